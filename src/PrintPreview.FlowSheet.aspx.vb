Imports Cylaza.Mediware.CAS.Domain
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports Cylaza.Mediware.PdfGenerator
Imports System.Text

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "HemoDialysis Flow Sheet Readings"
    ''' <summary>
    ''' Builds the flow sheet section and writes it into _FileData in place of every
    ''' "[FlowSheetReadings]" placeholder. When there are no readings the placeholder is replaced
    ''' with an empty string, so the heading and start time built first are dropped too.
    ''' </summary>
    Private Sub HdSummeryFlowSheetReading(ByRef _FileData As String)
        Dim sbHdSummeryFlowSheetReading As New StringBuilder
        Dim objDialysisBLL As New DialysisBLL
        Dim dtHdSummeryFlowSheet As New DataTable
        Dim dtDialStartTime As DataTable
        Dim StartTime As String = ""
        Dim StartTimeStaffID As String = ""
        Dim StartTimeStaffName As String = ""
        Dim dtStaffDetails As DataTable

        Try
            sbHdSummeryFlowSheetReading.Clear()
            dtDialStartTime = objDialysisBLL.getDialStartTime(Request("VisitNo").Trim)
            dtStaffDetails = New DialysisBLL().GetDialysisStaff("", "")
            ' The heading and start-time line are written whenever a table comes back, even one
            ' with no rows; StartTime and the user then print as empty text.
            If Not IsNothing(dtDialStartTime) Then
                sbHdSummeryFlowSheetReading.AppendLine("<h2 class='PrintSubTitle'>Flow Sheet Readings</h2>")

                If dtDialStartTime.Rows.Count > 0 Then
                    ' Only the first row is read; any later start-time rows are ignored.
                    StartTime = dtDialStartTime.Rows(0)("StartTime").ToString()
                    StartTimeStaffID = dtDialStartTime.Rows(0)("DVC_STARTSTAFFCODE").ToString()
                End If
                ' Staff are looked up only when a start code exists, so a missing code leaves the
                ' user name empty rather than matching a blank code.
                If Not IsNothing(StartTimeStaffID) AndAlso StartTimeStaffID.Trim.Length > 0 AndAlso Not IsNothing(dtStaffDetails) Then
                    Dim drDtStaff() As DataRow
                    ' DataTable.Select takes a filter expression with quoted string literals, so
                    ' each single quote in the code is doubled to keep the literal closed.
                    drDtStaff = dtStaffDetails.Select("[ST_CODE]='" & StartTimeStaffID.Replace("'", "''") & "'")
                    If Not IsNothing(drDtStaff) AndAlso drDtStaff.Count > 0 Then StartTimeStaffName = drDtStaff(0)("STC_DESC").ToString()
                End If

                sbHdSummeryFlowSheetReading.AppendLine("<b>" & "Dialysis Start Time" & " - " & HttpUtility.HtmlEncode(StartTime) & "</b>")
                sbHdSummeryFlowSheetReading.AppendLine(" , <b>" & "User" & " - " & HttpUtility.HtmlEncode(StartTimeStaffName) & "</b>")
            End If
            dtHdSummeryFlowSheet = objDialysisBLL.GetHemoDialysisFlowSheetDT(Request("VisitNo"))
            If dtHdSummeryFlowSheet.Rows.Count > 0 Then
                With dtHdSummeryFlowSheet

                    sbHdSummeryFlowSheetReading.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    sbHdSummeryFlowSheetReading.AppendLine("<tr>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("Sl#</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("Date & Time</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("BP(mm Hg)</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("Pulse(/min)</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("B/F(/min)</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("V.P</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("A.P</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("Temp (<sup>o</sup>F)</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("Complication</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("Medication</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("Route</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("UF Rate</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("Remarks</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("<td>")
                    sbHdSummeryFlowSheetReading.AppendLine("User</td>")
                    sbHdSummeryFlowSheetReading.AppendLine("</tr>")

                    Dim i As Integer = 0
                    ' i always equals k + 1, giving a serial number that starts at 1.
                    For k As Integer = 0 To dtHdSummeryFlowSheet.Rows.Count - 1
                        i = i + 1
                        sbHdSummeryFlowSheetReading.AppendLine("<tr>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & i & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        ' The value is parsed back from text, then formatted with the invariant
                        ' culture, so the output is always day/month/year with a 12-hour clock and
                        ' AM/PM, whatever the server culture.
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("TakeTime")), CDate(.Rows(k)("TakeTime").ToString()).ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture), "--") & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        ' AndAlso keeps DBNull out of the comparison. A null, zero or negative
                        ' reading prints "--", so a stored 0 reads the same as no reading. IIf
                        ' evaluates both branches, so nothing in either branch may fail on a null
                        ' value.
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("SBP")) AndAlso .Rows(k)("SBP") > 0, .Rows(k)("SBP"), "--") & " / ")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("DBP")) AndAlso .Rows(k)("DBP") > 0, .Rows(k)("DBP"), "--") & "  " & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("Pulse")) AndAlso .Rows(k)("Pulse") > 0, .Rows(k)("Pulse"), "--") & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("BlodFlow")) AndAlso .Rows(k)("BlodFlow") > 0, .Rows(k)("BlodFlow"), "--") & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("VP")) AndAlso .Rows(k)("VP") > 0, .Rows(k)("VP"), "--") & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("AP")) AndAlso .Rows(k)("AP") > 0, .Rows(k)("AP"), "--") & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("TempDP")) AndAlso .Rows(k)("TempDP") > 0, .Rows(k)("TempDP"), "--") & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        ' pre-wrap keeps the line breaks typed into the free-text complication and
                        ' medication notes.
                        sbHdSummeryFlowSheetReading.AppendLine("<td style='white-space: pre-wrap ! important;'>")
                        ' Free-text columns are HTML-encoded before insertion because the section
                        ' is raw HTML inside the template.
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("Complication")), .Rows(k)("Complication"), "--"))) & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td style='white-space: pre-wrap ! important;'>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("Medication")), .Rows(k)("Medication"), "--"))) & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("Route")), .Rows(k)("Route"), "--"))) & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("DSN_UFRATE")) AndAlso .Rows(k)("DSN_UFRATE") > 0, .Rows(k)("DSN_UFRATE"), "--") & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        ' Remarks and user print a blank instead of "--" when null.
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("DSC_REMARKS")), .Rows(k)("DSC_REMARKS"), " "))) & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("<td>")
                        sbHdSummeryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("USERNAME")), .Rows(k)("USERNAME"), " "))) & "" & "")
                        sbHdSummeryFlowSheetReading.AppendLine("</td>")
                        sbHdSummeryFlowSheetReading.AppendLine("</tr>")

                    Next
                    sbHdSummeryFlowSheetReading.AppendLine("</table>")
                End With
                ' String.Replace swaps every occurrence, so repeating the placeholder repeats the
                ' section.
                _FileData = _FileData.Replace("[FlowSheetReadings]", sbHdSummeryFlowSheetReading.ToString())
                sbHdSummeryFlowSheetReading.Clear()
            Else
                _FileData = _FileData.Replace("[FlowSheetReadings]", "")
            End If

        Catch ex As Exception
            ' The exception is logged and swallowed, so the rest of the report still renders. If
            ' it is thrown before a Replace, the literal "[FlowSheetReadings]" stays in the
            ' output.
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "") 'insert exception details into logfile
        End Try
    End Sub

#End Region
End Class
