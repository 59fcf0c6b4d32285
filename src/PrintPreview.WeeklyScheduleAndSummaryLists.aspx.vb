Imports System.Text
Imports System.IO
Imports System.Web


Imports Cylaza.Mediware.CAS.Domain
Imports System.Globalization


Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page
#Region "Weekly HD Schedule  "

    ''' <summary>
    ''' Builds the print-preview HTML for the page by loading an HTML template, swapping its
    ''' bracketed placeholders for markup built from data-access results, and showing the result in
    ''' PrintAreaDiv. The weekly routine emits, for each session row, seven day columns starting at
    ''' the "date" request value, each listing the bookings that start between that session's from
    ''' and to times on that day. Each summary routine takes the template text ByRef and replaces
    ''' one placeholder with a section or with an empty string, so a caller can run them one after
    ''' another on the same string. Every data value shown passes through HtmlText, which
    ''' HTML-encodes it. The routines log exceptions through the _genFn field and do not rethrow
    ''' them, so the summary routines need _genFn to hold an instance before they run, since they
    ''' never assign it.
    ''' </summary>
    Private Sub LoadWeeklyScheduleReport()
        ' The field is set here so that the helpers below and the logging in the Catch block both
        ' use the same instance.
        _genFn = New GenFunction

        Dim _StringBuilder As New StringBuilder
        Dim _DialysisBll As New DialysisBLL
        Dim _txtDate As Date

        Try

            Dim filePath = Server.MapPath("~") & "\html\"

            Dim fInfo = New FileInfo((filePath & "WeeklyHemodialysisSchedule.html"))

            Dim sr As StreamReader = fInfo.OpenText()

            ' The template is HTML-decoded once on load, so any entity-escaped markup in the file
            ' becomes literal tags before the placeholders are filled.
            Dim _FileData As String = Server.HtmlDecode(sr.ReadToEnd())

            sr.Close()
            _genFn.HospitalInformation(_FileData, "")

            _StringBuilder.Clear()

            Dim dtReport As New DataTable


            divPeriod.Visible = False


            ' Each returned row is one session, giving its heading (DSC_DESC) and the time window
            ' (DSD_FROMTIME, DSD_TOTIME) used to filter bookings for every day column.
            dtReport = _DialysisBll.LoadAllSessions("")

            Dim rowTR As DataRow

            ' With no session rows only [Report] is blanked, so [CurDate] and [EnterBy] stay in
            ' the output as written in the template.
            If dtReport.Rows.Count > 0 Then

                For Each rowTR In dtReport.Rows()

                    _StringBuilder.AppendLine("<div style='width:100%; float:left;text-align: left;'><span class='SubSession'>" & HtmlText(rowTR("DSC_DESC")) & "</span></br>")

                    Dim sessionName As String = rowTR("DSC_DESC")

                    ' The date is parsed and checked once per session row. If it fails, a
                    ' client-side error is shown and the Throw exits to the Catch, which skips the
                    ' assignment to PrintAreaDiv. When there are no sessions, the date is never
                    ' checked.
                    If _genFn.ConvertToDate(Request("date"), _txtDate, "dd/MM/yyyy") = False Then
                        _genFn.RunScript(Me, "ShowError('Error','Error on  Starting Date ');", True)
                        Throw New Exception("Error on Starting  Date")
                    End If

                    ' The loop stops while iterativeDate < EndDate, which gives exactly seven
                    ' columns. For example, a Monday start date makes EndDate the next Monday, so
                    ' the columns run Monday through Sunday.
                    Dim EndDate As Date = _txtDate.AddDays(7)

                    Dim iterativeDate As Date = _txtDate


                    Dim startingTime As String
                    Dim endingTime As String
                    Dim dayName As String


                    _StringBuilder.AppendLine("<Div style='width:100%'>")

                    ' Times are formatted as 12-hour values with AM/PM so that the strings built
                    ' below match the 'HH12:MI AM' mask passed to TO_DATE.
                    startingTime = _genFn.GetDateString(rowTR("DSD_FROMTIME"), "hh:mm tt")
                    endingTime = _genFn.GetDateString(rowTR("DSD_TOTIME"), "hh:mm tt")

                    While iterativeDate < EndDate
                        dayName = iterativeDate.ToString("dddd")

                        ' Each day box is 13% wide and floats left, so the seven boxes of one
                        ' session sit side by side.
                        _StringBuilder.AppendLine("<Div class='LGBorder LGShadow' style='width:13% !important; min-height:200px; margin-left:5px; color:black !important; float:left !important; overflow:hidden;'>")
                        _StringBuilder.AppendLine("<table style='width:100%;'>")
                        _StringBuilder.AppendLine("<tr>")
                        _StringBuilder.AppendLine("<td>")
                        _StringBuilder.AppendLine("<h3  style='background-color:rgb(228, 229, 223); padding: 5px;'>" & dayName & "</h3></td></tr>")
                        _StringBuilder.AppendLine("<tr><td><h3 style='background-color:rgb(203, 203, 203); padding: 5px;margin-top: -2px;'>" & iterativeDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "</h3></td></tr>")

                        Dim dtApmntList As New DataTable
                        Dim startingDateTime As String
                        Dim endingDateTime As String

                        ' Each bound combines this day's date with the session time, for example
                        ' "dd/MM/yyyy 08:00 AM". The invariant culture keeps the slashes, which
                        ' the 'dd/MM/yyyy' mask expects.
                        startingDateTime = iterativeDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & startingTime & ""
                        endingDateTime = iterativeDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & endingTime & ""

                        ' Both bounds are inclusive. A booking that starts exactly at the
                        ' session's end time is listed in that session, and also in the next
                        ' session if that session starts at the same time.
                        dtApmntList = _DialysisBll.GetAppointmentScheduleForReportDt("  DB.DBD_BOOKFRMTIME >= TO_DATE ('" & startingDateTime.Trim & "', 'dd/MM/yyyy HH12:MI AM') and  DB.DBD_BOOKFRMTIME <= TO_DATE ('" & endingDateTime.Trim & "', 'dd/MM/yyyy HH12:MI AM')  ")

                        If dtApmntList.Rows.Count > 0 Then
                            Dim rowTR1 As DataRow
                            For Each rowTR1 In dtApmntList.Rows()
                                _StringBuilder.AppendLine("<tr><td  style='border-bottom:1px solid gray; padding:2px;'>")
                                Dim _PatientName As String = ""

                                ' Names longer than 15 characters after trimming are cut to their
                                ' first 15 characters, so a 20-character name loses its last 5.
                                If rowTR1("PATNAME").ToString.Trim.Length > 15 Then
                                    _PatientName = rowTR1("PATNAME").ToString.Substring(0, 15)
                                Else
                                    _PatientName = rowTR1("PATNAME").ToString.Trim
                                End If

                                _StringBuilder.AppendLine("<span style='font-size:10px; color:Gray;white-space: nowrap;'>" & HtmlText(rowTR1("STIME").ToString) & " > " & HtmlText(rowTR1("Equipment").ToString) & "</span><br/><strong>" & HtmlText(_PatientName) & "</strong>")
                                _StringBuilder.AppendLine("</td></tr>")
                            Next
                        End If

                        ' A new appointment table is fetched for every day of every session, which
                        ' is 7 per session, and each one is disposed once its rows have been
                        ' written out.
                        dtApmntList.Dispose()

                        _StringBuilder.AppendLine("</table>")
                        _StringBuilder.AppendLine("</div>")
                        iterativeDate = iterativeDate.AddDays(1)
                    End While
                    ' Closes the per-session wrapper opened before the day loop, so the next
                    ' session's heading starts below this week's row of boxes.
                    _StringBuilder.AppendLine("</div>")

                Next
                ' The placeholders are replaced only after every session has been appended, so
                ' [Report] receives the whole week for all sessions in one string.
                _FileData = _FileData.Replace("[Report]", _StringBuilder.ToString)
                _FileData = _FileData.Replace("[CurDate]", Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))

                Dim _UserProfileBll As New UserProfileBLL
                Dim dtUser As New DataTable
                Dim _UserName As Object
                ' The whole user table is loaded and then filtered in memory by the session's
                ' UserCode.
                dtUser = _UserProfileBll.GetDatatable("")

                Dim drUser As DataRow() = dtUser.Select("[UserCode]='" & Session("UserCode") & "'")
                ' When no user matches, _UserName stays Nothing, and HtmlText turns it into an
                ' empty string for [EnterBy].
                If drUser.Length > 0 Then _UserName = drUser(0)("UserName")

                _FileData = _FileData.Replace("[EnterBy]", HtmlText(_UserName))
                _StringBuilder.Clear()
            Else
                _FileData = _FileData.Replace("[Report]", "")

            End If

            ' This line is only reached when no exception occurred. After a failure, PrintAreaDiv
            ' keeps its earlier content and visibility.
            PrintAreaDiv.InnerHtml = _FileData
            PrintAreaDiv.Visible = True
        Catch ex As Exception
            ' The log entry records the method name, the message and the raw URL. The exception is
            ' not rethrown, so the page still renders.
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


#End Region


#Region "Summary"
    ''' <summary>
    ''' Writes a single table row with one disabled checkbox cell per patient comorbidity, labelled
    ''' with the description looked up from the master list by CBC_CODE, and fills [Commorbidities].
    ''' The placeholder spelling must match the template's exactly.
    ''' </summary>
    Private Sub HdSummaryComorbidities(ByRef _FileData As String)
        Dim _StringBuilder As New StringBuilder
        Try
            Dim _ComorbiditiesDetailTable As New DataTable
            Dim _Description As String

            _ComorbiditiesDetailTable = New DialysisBLL().GetPatientComorbidities(Request("Pt_No"))
            If _ComorbiditiesDetailTable.Rows.Count > 0 Then
                _StringBuilder.Clear()

                _StringBuilder.AppendLine("<h2 class='PrintSubTitle'>Comorbidities</h2>")
                _StringBuilder.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                _StringBuilder.AppendLine("<tr>")
                For Each rowTR2 As DataRow In _ComorbiditiesDetailTable.Rows()
                    _StringBuilder.AppendLine("<td>")
                    ' The master list is fetched again on every pass of the loop, once for each
                    ' patient comorbidity row.
                    Dim _ComorbiditiesMaster As DataTable = New DialysisBLL().GetComorbidities()
                    ' If no master row matches the code, indexing (0) throws. The Catch logs it
                    ' and [Commorbidities] is left unreplaced in the template.
                    _Description = HtmlText(_ComorbiditiesMaster.Select("[CBC_CODE]='" & rowTR2("CBC_CODE").ToString() & "'")(0)("CBC_DESCRIPTION").ToString())
                    ' Only the exact value "Y" produces a checked box. Any other status gives an
                    ' unchecked one.
                    If rowTR2("PCC_STATUS") = "Y" Then
                        ' The encoded description is used both in the checkbox id and in the
                        ' label's for attribute, which ties each label to its own box.
                        _StringBuilder.AppendLine("<input type='checkbox' disabled='disabled' checked='checked' id='chk" & _Description & "' />")
                    Else
                        _StringBuilder.AppendLine("<input type='checkbox'disabled='disabled'  id='chk" & _Description & "' />")
                    End If
                    _StringBuilder.AppendLine("<label for='chk" & _Description & "'>" & _Description & "</td>")

                Next

                _StringBuilder.AppendLine("</tr>")
                _StringBuilder.AppendLine("</table>")
                _FileData = _FileData.Replace("[Commorbidities]", _StringBuilder.ToString())
            Else
                _FileData = _FileData.Replace("[Commorbidities]", "")
            End If
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Appends up to two sections to one builder: the outside-vaccination text from the visit's
    ''' dialysis plan, then the patient's immunization list. Both sections go into [Vaccination]
    ''' together.
    ''' </summary>
    Private Sub HdSummaryVaccination(ByRef _FileData As String)
        Dim _DialysisBll As New DialysisBLL
        Dim _StringBuilder As New StringBuilder
        Try
            Dim dt As New DataTable
            dt = _DialysisBll.GetDialysisPlan(Request("VisitNo"))
            If dt.Rows.Count > 0 Then
                _StringBuilder.AppendLine("<h2 class='PrintSubTitle'>Outside Vaccination</h2>")
                _StringBuilder.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                _StringBuilder.AppendLine("<tr>")
                _StringBuilder.AppendLine("<td>")
                ' Only the first plan row is read. A DBNull value is shown as "--".
                _StringBuilder.AppendLine("" & HtmlText(IIf(IsDBNull(dt.Rows(0)("DPC_OUTSIDEVACCINATION")) = False, dt.Rows(0)("DPC_OUTSIDEVACCINATION"), "--")) & "")
                _StringBuilder.AppendLine("</td>")
                _StringBuilder.AppendLine("</tr>")
                _StringBuilder.AppendLine("</table>")
            End If


            Dim _ImmunizationTable As New DataTable

            _ImmunizationTable = New ImmunizationBLL().LoadImmunization(Request("Pt_No"), "", False, True, "", "")


            If _ImmunizationTable.Rows.Count > 0 Then

                _StringBuilder.AppendLine("<h2 class='PrintSubTitle'>Vaccination</h2>")
                _StringBuilder.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                _StringBuilder.AppendLine("<tr>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Test</td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Done On </td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Report By</td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Due On </td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Remarks</td>")
                _StringBuilder.AppendLine("</tr>")
                For Each rowTR As DataRow In _ImmunizationTable.Rows()
                    _StringBuilder.AppendLine("<tr>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("VACCINATION")) & "</td>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("given_date")) & "</td>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("USC_NAME")) & "</td>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("END_DueDATE")) & "</td>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("NURSE_REMARKS")) & "</td>")
                    _StringBuilder.AppendLine("</tr>")
                Next

                _StringBuilder.AppendLine("</table>")
            End If
            ' If neither source returned rows, the builder is empty and the placeholder is removed
            ' rather than left in the output.
            If _StringBuilder.ToString.Trim.Length > 0 Then
                _FileData = _FileData.Replace("[Vaccination]", _StringBuilder.ToString())
            Else
                _FileData = _FileData.Replace("[Vaccination]", "")
            End If
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub


    ''' <summary>
    ''' Lists one table row per saved dialyser-usage record for the request's VisitNo, under a fixed
    ''' header row, and fills [DialyserUsage], or blanks it when there are no records.
    ''' </summary>
    Private Sub HdSummaryDialyserUsage(ByRef _FileData As String)
        Dim _DialyserUsageTable As New DataTable
        Dim _StringBuilder As New StringBuilder
        Try

            _DialyserUsageTable = New DialysisBLL().GetSavedDialysateData(Request("VisitNo"), "")

            If _DialyserUsageTable.Rows.Count > 0 Then

                _StringBuilder.AppendLine("<h2 class='PrintSubTitle'>Dialyser Usage</h2>")
                _StringBuilder.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                _StringBuilder.AppendLine("<tr>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Dialyzer</td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Dialyzer Type</td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Dialyzer ID</td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("FBV</td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Volume %</td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("User</td>")
                _StringBuilder.AppendLine("<td>")
                _StringBuilder.AppendLine("Date</td>")
                _StringBuilder.AppendLine("</tr>")
                For Each rowTR As DataRow In _DialyserUsageTable.Rows()
                    _StringBuilder.AppendLine("<tr>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("DBC_DESC")) & "</td>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("DTC_DESC")) & "</td>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("DUC_DIALYSERID")) & "</td>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("DUN_FBV")) & "</td>")
                    _StringBuilder.AppendLine("<td>")
                    ' The percent sign is added after the encoded value, so the source column
                    ' holds only the number.
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("DUN_VOLPERCENTAGE")) & " % </td>")
                    _StringBuilder.AppendLine("<td>")
                    _StringBuilder.AppendLine("" & HtmlText(rowTR("USC_NAME")) & "</td>")
                    _StringBuilder.AppendLine("<td>")
                    ' The date cell uses a new GenFunction instance rather than _genFn, and is
                    ' written without passing through HtmlText.
                    _StringBuilder.AppendLine("" & New GenFunction().GetDateString(rowTR("DUD_DATE"), "dd/MM/yyyy hh:mm:ss tt") & "</td>")
                    _StringBuilder.AppendLine("</tr>")
                Next

                _StringBuilder.AppendLine("</table>")

            End If
            If _StringBuilder.ToString.Trim.Length > 0 Then
                _FileData = _FileData.Replace("[DialyserUsage]", _StringBuilder.ToString())
            Else
                _FileData = _FileData.Replace("[DialyserUsage]", "")
            End If
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Concatenating with "" turns Nothing and DBNull into an empty string before encoding, so
    ''' callers can pass raw DataRow values.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(CStr("" & value))
    End Function

    ''' <summary>
    ''' The match is case-sensitive. "M", "F" and "T" get their own labels; "O", lowercase codes,
    ''' empty strings and every other value all return "Other".
    ''' </summary>
    Private Function GetGender(ByVal GenderCode As String) As String
        Select Case GenderCode
            Case "M"
                Return "Male"
            Case "F"
                Return "Female"
            Case "T"
                Return "Transgender"
            Case "O"
                Return "Other"
            Case Else
                Return "Other"
        End Select
    End Function

End Class
