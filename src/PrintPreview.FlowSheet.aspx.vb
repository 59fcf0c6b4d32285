' Fills the "[FlowSheetReadings]" placeholder of a print template with an HTML section for one
' dialysis visit, identified by the VisitNo request value. It first builds a heading line from the
' visit's dialysis start time, looking up the starting staff member's name in the staff table. It
' then appends a table with one row per flow sheet reading. Null or non-positive numeric readings
' print as "--", and free-text columns are HTML-encoded. Any exception is logged and swallowed, so
' the template keeps whatever state it had when the failure happened.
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
    ''' _FileData is passed ByRef, so the caller's template string itself receives the replacement,
    ''' and only when the method reaches one of the two Replace calls.
    ''' </summary>
    Private Sub HdSummaryFlowSheetReading(ByRef _FileData As String)
        Dim sbHdSummaryFlowSheetReading As New StringBuilder
        Dim objDialysisBLL As New DialysisBLL
        Dim dtHdSummaryFlowSheet As New DataTable
        Dim dtDialStartTime As DataTable
        Dim StartTime As String = ""
        Dim StartTimeStaffID As String = ""
        Dim StartTimeStaffName As String = ""
        Dim dtStaffDetails As DataTable

        Try
            sbHdSummaryFlowSheetReading.Clear()
            ' If VisitNo is absent from the request, Trim throws, and the Catch below logs it with
            ' the placeholder still in the template.
            dtDialStartTime = objDialysisBLL.getDialStartTime(Request("VisitNo").Trim)
            ' This staff table is used only to turn the start-staff code into a display name.
            dtStaffDetails = New DialysisBLL().GetDialysisStaff("", "")
            ' The heading is added whenever the table object exists, even if it has no rows; in
            ' that case both the time and the user print blank.
            If Not IsNothing(dtDialStartTime) Then
                sbHdSummaryFlowSheetReading.AppendLine("<h2 class='PrintSubTitle'>Flow Sheet Readings</h2>")

                If dtDialStartTime.Rows.Count > 0 Then
                    ' Only the first row is read, and any further rows are ignored.
                    StartTime = dtDialStartTime.Rows(0)("StartTime").ToString()
                    StartTimeStaffID = dtDialStartTime.Rows(0)("DVC_STARTSTAFFCODE").ToString()
                End If
                ' A blank staff code skips the lookup, so the "User" part of the heading stays
                ' empty.
                If Not IsNothing(StartTimeStaffID) AndAlso StartTimeStaffID.Trim.Length > 0 AndAlso Not IsNothing(dtStaffDetails) Then
                    Dim drDtStaff() As DataRow
                    ' Single quotes are doubled so the code forms a valid DataTable.Select string
                    ' literal; for example, a code of A'1 becomes the filter [ST_CODE]='A''1'.
                    drDtStaff = dtStaffDetails.Select("[ST_CODE]='" & StartTimeStaffID.Replace("'", "''") & "'")
                    ' If more than one staff row matches, the first one supplies the name; with no
                    ' match the name stays empty.
                    If Not IsNothing(drDtStaff) AndAlso drDtStaff.Count > 0 Then StartTimeStaffName = drDtStaff(0)("STC_DESC").ToString()
                End If

                sbHdSummaryFlowSheetReading.AppendLine("<b>" & "Dialysis Start Time" & " - " & HttpUtility.HtmlEncode(StartTime) & "</b>")
                sbHdSummaryFlowSheetReading.AppendLine(" , <b>" & "User" & " - " & HttpUtility.HtmlEncode(StartTimeStaffName) & "</b>")
            End If
            ' This passes the untrimmed VisitNo, unlike the start-time lookup above. A Nothing
            ' result would throw on .Rows and end in the Catch.
            dtHdSummaryFlowSheet = objDialysisBLL.GetHemoDialysisFlowSheetDT(Request("VisitNo"))
            If dtHdSummaryFlowSheet.Rows.Count > 0 Then
                With dtHdSummaryFlowSheet

                    ' The header row has thirteen cells, and each data row below must emit
                    ' thirteen cells in the same order.
                    sbHdSummaryFlowSheetReading.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    sbHdSummaryFlowSheetReading.AppendLine("<tr>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("Sl#</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("Date & Time</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("BP(mm Hg)</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("Pulse(/min)</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("B/F(/min)</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("V.P</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("A.P</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("Temp (<sup>o</sup>F)</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("Complication</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("Medication</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("Route</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("UF Rate</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("Remarks</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("<td>")
                    sbHdSummaryFlowSheetReading.AppendLine("User</td>")
                    sbHdSummaryFlowSheetReading.AppendLine("</tr>")

                    Dim i As Integer = 0
                    ' The serial number i always equals k + 1, so readings are numbered from 1 in
                    ' the order the data layer returns them.
                    For k As Integer = 0 To dtHdSummaryFlowSheet.Rows.Count - 1
                        i = i + 1
                        sbHdSummaryFlowSheetReading.AppendLine("<tr>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        sbHdSummaryFlowSheetReading.AppendLine("" & i & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        ' The value is turned into text and then parsed back by CDate under the
                        ' current culture. It is then written with the invariant culture as
                        ' day/month/year and a 12-hour time with AM/PM.
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("TakeTime")), CDate(.Rows(k)("TakeTime").ToString()).ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture), "--") & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        ' AndAlso keeps DBNull from reaching the "> 0" comparison, and zero or
                        ' negative values also print "--". For example, SBP 120 with DBP 0 renders
                        ' as "120 / --".
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("SBP")) AndAlso .Rows(k)("SBP") > 0, .Rows(k)("SBP"), "--") & " / ")
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("DBP")) AndAlso .Rows(k)("DBP") > 0, .Rows(k)("DBP"), "--") & "  " & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("Pulse")) AndAlso .Rows(k)("Pulse") > 0, .Rows(k)("Pulse"), "--") & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("BlodFlow")) AndAlso .Rows(k)("BlodFlow") > 0, .Rows(k)("BlodFlow"), "--") & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("VP")) AndAlso .Rows(k)("VP") > 0, .Rows(k)("VP"), "--") & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("AP")) AndAlso .Rows(k)("AP") > 0, .Rows(k)("AP"), "--") & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        ' Temperature follows the same rule as the other numeric columns: a
                        ' missing, zero or below-zero value shows as "--".
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("TempDP")) AndAlso .Rows(k)("TempDP") > 0, .Rows(k)("TempDP"), "--") & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        ' pre-wrap keeps line breaks and spacing from the stored complication text
                        ' in the printed cell.
                        sbHdSummaryFlowSheetReading.AppendLine("<td style='white-space: pre-wrap ! important;'>")
                        ' The "--" fallback is chosen before encoding, so null text shows "--"
                        ' while stored text is encoded before it is placed in the cell.
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("Complication")), .Rows(k)("Complication"), "--"))) & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td style='white-space: pre-wrap ! important;'>")
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("Medication")), .Rows(k)("Medication"), "--"))) & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("Route")), .Rows(k)("Route"), "--"))) & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        ' The UF rate uses the same positive-only display rule as the vital signs.
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & IIf(Not IsDBNull(.Rows(k)("DSN_UFRATE")) AndAlso .Rows(k)("DSN_UFRATE") > 0, .Rows(k)("DSN_UFRATE"), "--") & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        ' Remarks and user fall back to a single space rather than "--", so a null
                        ' value leaves the cell visually empty.
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("DSC_REMARKS")), .Rows(k)("DSC_REMARKS"), " "))) & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("<td>")
                        sbHdSummaryFlowSheetReading.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(.Rows(k)("USERNAME")), .Rows(k)("USERNAME"), " "))) & "" & "")
                        sbHdSummaryFlowSheetReading.AppendLine("</td>")
                        sbHdSummaryFlowSheetReading.AppendLine("</tr>")

                    Next
                    sbHdSummaryFlowSheetReading.AppendLine("</table>")
                End With
                ' Every occurrence of the placeholder in the template receives the same heading
                ' and table.
                _FileData = _FileData.Replace("[FlowSheetReadings]", sbHdSummaryFlowSheetReading.ToString())
                sbHdSummaryFlowSheetReading.Clear()
            Else
                ' With no readings the placeholder is removed, and the start-time heading built
                ' above is discarded along with it.
                _FileData = _FileData.Replace("[FlowSheetReadings]", "")
            End If

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. The exception is not rethrown, so the caller carries on rendering the rest of
            ' the template.
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "") 'insert exception details into logfile
        End Try
    End Sub

#End Region
End Class
