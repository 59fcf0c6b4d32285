' Two methods of the print preview page build the HTML for a dialysis summary printout.
' LoadPatientWiseHDInvestTreatments reads the HDSummary.html template and fills in hospital and
' patient details. It then builds a grid of test results with one column per distinct date in the
' chosen range, blanks the other section placeholders, passes the text to HdSummaryDialyserUsage
' and shows the result in PrintAreaDiv. HdSummaryMedication takes template text by reference and
' replaces its [Medication] placeholder with a numbered table of the medicines for the VisitNo
' request value. Because the first method blanks [Medication], the second only has an effect on
' text where that placeholder is still present.
Imports System.Web.Services
Imports Cylaza.Mediware.CAS.Domain
Imports System.Globalization
Imports System.IO
Imports Cylaza.Mediware.CAS.Core
Imports System.Web
Imports Cylaza.Mediware.PdfGenerator.PdfGeneratorClass
Imports System.Text
Imports System.Linq
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Needs the hidFdte and hidTdte hidden fields in dd/MM/yyyy form and a Pt_No request value. If
    ''' any of them is empty, PrintAreaDiv keeps its earlier content.
    ''' </summary>
    Private Sub LoadPatientWiseHDInvestTreatments()
        Dim fromDate As Date, toDate As DateTime
        Dim str As String = ""

        Dim sr As StreamReader
        Dim objStrBuilder As StringBuilder = New StringBuilder()
        Dim _genFunctions As GenFunction = New GenFunction()


        Dim dialysis As DialysisBLL = New DialysisBLL()

        ' Both dates are filled through their by-reference arguments using the fixed dd/MM/yyyy
        ' pattern, whatever culture the server runs under.
        _genFn.ConvertToDate(hidFdte.Value, fromDate, "dd/MM/yyyy")
        _genFn.ConvertToDate(hidTdte.Value, toDate, "dd/MM/yyyy")


        ' The invariant culture makes the "/" in the pattern print as a slash, so the labels match
        ' the format of the hidden fields.
        lblFrom.InnerHtml = fromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        lblTo.InnerHtml = toDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)

        objStrBuilder.Append("<style type='text/css'>" &
            "border-collapse: collapse; border-spacing: 0;width: 100%;float: left;" &
            ".CommonTables td {border: 1px solid #ccc; width: 10%;}" &
            ".CommonTable tr td {border: 1px solid #ccc;width: 2%;}" &
            "</style>")
        Try
            Dim filePath As String = Server.MapPath("~") & "\html\"
            Dim txtFileInfo As FileInfo = New FileInfo(filePath & "HDSummary.html")
            sr = txtFileInfo.OpenText()
            ' The template is HTML-decoded after reading, so entity-encoded markup in the file
            ' becomes real tags before the placeholders are replaced.
            str = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            _genFn.HospitalInformation(str, "")
            PatientDetails(str, "N")


            objStrBuilder.Clear()


            Dim dtPatMedDiagnosis As DataTable = New DataTable()
            If hidFdte.Value <> "" And hidTdte.Value <> "" And Request("Pt_No") <> "" Then

                ' Equal dates pass this check, so a single-day range is allowed. On a reversed
                ' range the method returns before datepick() is registered.
                If fromDate > toDate Then
                    _genFn.RunScript(Me, "ShowError('Warning','From Date Must Be Less Than To Date ');", True)
                    Exit Sub
                End If

                dtPatMedDiagnosis = dialysis.GetDialysisTests(Request("Pt_No"), fromDate, toDate, "")


                ' Column headers are the BMD_DATE values as dd/MM/yyyy strings with duplicates
                ' removed. The comparison is on text, so times on the same day merge: rows dated
                ' 01/03, 01/03 and 05/03 give two columns.
                Dim items = New List(Of String)
                For i As Integer = 0 To dtPatMedDiagnosis.Rows.Count - 1
                    items.Add(_genFn.GetDateString(dtPatMedDiagnosis.Rows(i)("BMD_DATE"), "dd/MM/yyyy"))
                Next
                Dim uniqueItems = items.Distinct().ToList()

                If uniqueItems.Count > 0 Then

                    objStrBuilder.AppendLine("<h2 class='PrintSubTitle'>Investigation and Treatment Summary</h2>")
                    objStrBuilder.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    objStrBuilder.AppendLine("<tr>")
                    ' The loop runs Count + 1 times. Pass 0 writes the "Date" corner cell and pass
                    ' i writes date i - 1, so three dates give four header cells.
                    For i As Integer = 0 To uniqueItems.Count
                        If i = 0 Then
                            objStrBuilder.AppendLine("<td>Date</td>")
                        Else

                            objStrBuilder.AppendLine("<td>" & uniqueItems(i - 1) & "</td>")
                        End If
                    Next
                    objStrBuilder.AppendLine("</tr>")
                    Dim Datestr As String

                    ' Each data row becomes its own table row labelled with PDC_PRINT, so rows are
                    ' not grouped by test. Only the cell whose column date matches the row's date
                    ' gets a value. With columns 01/03 and 05/03, a row from 05/03 gives an empty
                    ' cell followed by its result.
                    For k As Integer = 0 To dtPatMedDiagnosis.Rows.Count - 1

                        Datestr = _genFn.GetDateString(dtPatMedDiagnosis.Rows(k)("BMD_DATE"), "dd/MM/yyyy")

                        objStrBuilder.AppendLine("<tr>")
                        objStrBuilder.AppendLine("<td>" & Server.HtmlEncode(Convert.ToString(dtPatMedDiagnosis.Rows(k)("PDC_PRINT"))) & "</td>")
                        For j As Integer = 0 To uniqueItems.Count - 1
                            If Datestr = uniqueItems(j) Then
                                ' The numeric tsn_result is preferred. When it is null, the text
                                ' tsc_result is shown instead, and if both are null the cell is
                                ' empty.
                                If Not IsDBNull(dtPatMedDiagnosis.Rows(k)("tsn_result")) Then
                                    ' Colouring is only checked when both a lower limit and units
                                    ' are present. Without units, an out-of-range value prints in
                                    ' plain text.
                                    If Not IsDBNull(dtPatMedDiagnosis.Rows(k)("TSN_FROM_NORM")) Then
                                        If Not IsDBNull(dtPatMedDiagnosis.Rows(k)("TSC_UNITS")) Then
                                            ' A result is shown in red when it is below
                                            ' TSN_FROM_NORM or above a TSN_TO_NORM that is set. A
                                            ' value equal to either limit counts as in range.
                                            If dtPatMedDiagnosis.Rows(k)("TSN_FROM_NORM") > dtPatMedDiagnosis.Rows(k)("tsn_result") OrElse (Not IsDBNull(dtPatMedDiagnosis.Rows(k)("TSN_TO_NORM")) AndAlso dtPatMedDiagnosis.Rows(k)("TSN_TO_NORM") < dtPatMedDiagnosis.Rows(k)("tsn_result")) Then
                                                ' The "###0.##" pattern keeps at most two decimals
                                                ' and drops trailing zeros, so 12.50 prints as 12.5
                                                ' and 7 as 7. The units follow with no space
                                                ' between.
                                                objStrBuilder.AppendLine("<td><span style='color:red'>" & Format(dtPatMedDiagnosis.Rows(k)("tsn_result"), "###0.##") & Server.HtmlEncode(Convert.ToString(dtPatMedDiagnosis.Rows(k)("TSC_UNITS"))) & "</span></td>")
                                            Else
                                                objStrBuilder.AppendLine("<td>" & Format(dtPatMedDiagnosis.Rows(k)("tsn_result"), "###0.##") & Server.HtmlEncode(Convert.ToString(dtPatMedDiagnosis.Rows(k)("TSC_UNITS"))) & "</td>")
                                            End If
                                        Else
                                            objStrBuilder.AppendLine("<td>" & Format(dtPatMedDiagnosis.Rows(k)("tsn_result"), "###0.##") & "</td>")
                                        End If

                                    Else

                                        ' With no lower limit the value is never coloured, even
                                        ' when TSN_TO_NORM is set.
                                        If Not IsDBNull(dtPatMedDiagnosis.Rows(k)("TSC_UNITS")) Then
                                            objStrBuilder.AppendLine("<td>" & Format(dtPatMedDiagnosis.Rows(k)("tsn_result"), "###0.##") & Server.HtmlEncode(Convert.ToString(dtPatMedDiagnosis.Rows(k)("TSC_UNITS"))) & "</td>")

                                        Else
                                            objStrBuilder.AppendLine("<td>" & Format(dtPatMedDiagnosis.Rows(k)("tsn_result"), "###0.##") & "</td>")
                                        End If
                                    End If
                                Else

                                    If Not IsDBNull(dtPatMedDiagnosis.Rows(k)("tsc_result")) Then
                                        objStrBuilder.AppendLine("<td>" & Server.HtmlEncode(Convert.ToString(dtPatMedDiagnosis.Rows(k)("tsc_result"))) & "</td>")
                                    Else
                                        objStrBuilder.AppendLine("<td></td>")
                                    End If

                                End If
                            Else
                                objStrBuilder.AppendLine("<td></td>")

                            End If
                        Next
                        objStrBuilder.AppendLine("</tr>")
                    Next


                    objStrBuilder.AppendLine("</table>")
                Else
                    ' When no dates were found, the section is replaced by an empty string and no
                    ' heading is printed.
                    objStrBuilder.Clear()
                End If

                ' The investigations grid fills its own placeholder, and every other section
                ' placeholder is blanked so no bracketed tokens appear in the printout.
                ' [Medication] is among those blanked.
                str = str.Replace("[HDInvestigations]", objStrBuilder.ToString())
                str = str.Replace("[HDPatientRecord]", "")
                str = str.Replace("[HDPrescription]", "")

                str = str.Replace("[Diagnosis]", "")
                str = str.Replace("[Objective]", "")
                str = str.Replace("[AccessStatus]", "")
                str = str.Replace("[Plan]", "")
                str = str.Replace("[AntiCoagulation]", "")
                str = str.Replace("[Medication]", "")
                str = str.Replace("[FlowSheetReadings]", "")
                str = str.Replace("[PostAssessment]", "")

                str = str.Replace("[LastDialysisInfo]", "")
                str = str.Replace("[Subjective]", "")
                str = str.Replace("[Commorbidities]", "")
                str = str.Replace("[Vaccination]", "")


                HdSummaryDialyserUsage(str)
                objStrBuilder.Clear()

                PrintAreaDiv.InnerHtml = str
            End If
            ' This line runs on the normal path and when an input is missing, but not after the
            ' date-order warning or an exception.
            _genFn.RunScript(Me, "datepick();", True)
        Catch ex As Exception
            ' The error is logged and not rethrown, so the page renders with whatever had already
            ' been set.
            _genFunctions.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub


    ''' <summary>
    ''' Builds the medication section from the visit's DialysisBLL rows. The text is passed by
    ''' reference, so the caller's string receives the replacement.
    ''' </summary>
    Private Sub HdSummaryMedication(ByRef _FileData As String)
        Dim _dialysisBll As DialysisBLL = New DialysisBLL()
        Dim dtMeds As DataTable = New DataTable()
        Dim objStrBuilder As StringBuilder = New StringBuilder()

        Try
            dtMeds = _dialysisBll.getDialMedication(Request("VisitNo"))

            ' The extra User column starts as DBNull. Rows with a blank DMC_USERCODE keep that
            ' value and print "--" in the Staff column.
            dtMeds.Columns.Add("User")

            If dtMeds.Rows.Count > 0 Then

                For Each drw As DataRow In dtMeds.Rows
                    If drw("DMC_USERCODE").ToString().Trim().Length > 0 Then

                        drw("User") = _dialysisBll.GetUser(drw("DMC_USERCODE").ToString())
                    End If
                    ' This commits the row edits so the table no longer marks them as changed. The
                    ' generated HTML does not depend on it.
                    dtMeds.AcceptChanges()
                Next


                With dtMeds

                    objStrBuilder.Clear()
                    objStrBuilder.AppendLine("<h2 class='PrintSubTitle'>Medication</h2>")
                    objStrBuilder.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    objStrBuilder.AppendLine("<tr>")
                    objStrBuilder.AppendLine("<td>")
                    objStrBuilder.AppendLine("Sl#</td>")
                    objStrBuilder.AppendLine("<td>")
                    objStrBuilder.AppendLine("Medicine</td>")
                    objStrBuilder.AppendLine("<td>")
                    objStrBuilder.AppendLine("Remarks</td>")
                    objStrBuilder.AppendLine("<td>")
                    objStrBuilder.AppendLine("Given</td>")
                    objStrBuilder.AppendLine("<td>")
                    objStrBuilder.AppendLine("Staff</td>")
                    objStrBuilder.AppendLine("</tr>")

                    ' Runs from 1 up to the row count, giving the Sl# serial numbers.
                    Dim m As Integer = 0

                    For i As Integer = 0 To dtMeds.Rows.Count - 1
                        m = m + 1
                        objStrBuilder.AppendLine("<tr>")
                        objStrBuilder.AppendLine("<td>")
                        objStrBuilder.AppendLine("" & m & "")
                        objStrBuilder.AppendLine("</td>")
                        objStrBuilder.AppendLine("<td>")
                        ' Null medicine names and remarks print as "--", and any text is
                        ' HTML-encoded before it is inserted.
                        objStrBuilder.AppendLine("" & Server.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(i).Item("ITC_DESC")), .Rows(i).Item("ITC_DESC"), "--"))) & "")
                        objStrBuilder.AppendLine("</td>")
                        objStrBuilder.AppendLine("<td>")
                        objStrBuilder.AppendLine("" & Server.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(i).Item("DMC_REMARKS")), .Rows(i).Item("DMC_REMARKS"), "--"))) & "")
                        objStrBuilder.AppendLine("</td>")
                        objStrBuilder.AppendLine("<td>")
                        ' DMC_MEDGIVEN decides the Given cell. "Y" shows the time given, or "--"
                        ' if no time is stored. "N" shows "Not Given". A null or any other value
                        ' leaves the cell empty.
                        If Not IsDBNull(.Rows(i).Item("DMC_MEDGIVEN")) AndAlso .Rows(i).Item("DMC_MEDGIVEN") = "Y" Then
                            objStrBuilder.AppendLine("" & Server.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(i).Item("DMD_MEDGIVENTIME")), .Rows(i).Item("DMD_MEDGIVENTIME"), "--"))) & "")
                        ElseIf Not IsDBNull(.Rows(i).Item("DMC_MEDGIVEN")) AndAlso .Rows(i).Item("DMC_MEDGIVEN") = "N" Then
                            objStrBuilder.AppendLine("Not Given")
                        End If
                        objStrBuilder.AppendLine("</td>")
                        objStrBuilder.AppendLine("<td>")
                        objStrBuilder.AppendLine("" & Server.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(i).Item("User")), .Rows(i).Item("User"), "--"))) & "")
                        objStrBuilder.AppendLine("</td>")
                        objStrBuilder.AppendLine("</tr>")
                    Next
                    objStrBuilder.AppendLine("</table>")

                End With

                _FileData = _FileData.Replace("[Medication]", objStrBuilder.ToString)
                objStrBuilder.Clear()
            Else
                ' With no medication rows, the placeholder is removed so nothing prints for this
                ' section.
                _FileData = _FileData.Replace("[Medication]", "")
            End If

        Catch ex As Exception
            ' If the failure happens before the replacement, the caller's text still contains
            ' [Medication] unchanged.
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
