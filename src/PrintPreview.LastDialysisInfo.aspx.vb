' Fills two placeholders in a print-preview HTML template with content built from the dialysis
' record of the visit named by the VisitNo request value. The visit row comes first. A
' previous-dialysis details row, looked up from that visit's patient and serial number, supplies
' machine, tubing, dialyzer, FBV, reuse and date values wherever the visit's own column is null.
' The template string is passed by reference and rewritten in place: [LastDialysisInfo] becomes a
' four-row table, and [Subjective] becomes a small table or is removed. Exceptions are logged and
' not rethrown, so the caller continues with whatever replacements were already made.
#Region "Imports"
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.HttpContext
Imports System.IO
Imports System.Web
Imports System.Text
Imports Cylaza.Sysatro.PdfGenerator.Pdf

#End Region

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Only the first row of each lookup is read. When the visit lookup returns no rows, both
    ''' tokens are cleared and no details lookup happens.
    ''' </summary>
    Private Sub previousDialInfoAndSubjective(ByRef _FileData As String)
        Dim objDBLL As New DialysisBLL
        Dim strHTML As StringBuilder
        Dim dtVisitDialInfo As New DataTable
        strHTML = New StringBuilder
        Dim dtPreviousDialDetails As New DataTable
        ' The visit number comes straight from the request collection, so this depends on the page
        ' having been opened with a VisitNo value.
        dtVisitDialInfo = objDBLL.GetDialysisVisits(Request("VisitNo"), "")
        If dtVisitDialInfo.Rows.Count > 0 Then
            Try

                ' PT_NO and Dv_Slno from the first visit row key the previous-details lookup. If
                ' that lookup returns no rows, every fallback cell below prints "--".
                dtPreviousDialDetails = objDBLL.GetPreviousDialDetails(CStr(dtVisitDialInfo.Rows(0)("PT_NO")), dtVisitDialInfo.Rows(0)("Dv_Slno"))
                ' The same builder is reused for both sections, so it is cleared before each
                ' section and after each replacement.
                strHTML.Clear()
                strHTML.AppendLine("<h2 class='PrintSubTitle'>Last Dialysis Info</h2>")
                strHTML.AppendLine("<table style='width: 100%;' class='CommonTable' >")
                strHTML.AppendLine("<tr>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Pre HD Weight</td>")
                strHTML.AppendLine("<td>")
                ' AndAlso matters here: if the value is DBNull, the "> 0" comparison is never
                ' evaluated and so cannot throw. A null, zero or negative weight prints as "--
                ' Kg", because the unit is appended either way.
                strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDPREWGT")) AndAlso dtVisitDialInfo.Rows(0)("DVN_LDPREWGT") > 0, dtVisitDialInfo.Rows(0)("DVN_LDPREWGT"), "--") & " Kg")
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Machine</td>")
                strHTML.AppendLine("<td>")
                ' Fallback order for each equipment cell: the visit's own column, then the
                ' previous-details column, then "--". Free-text names are HtmlEncoded. Numeric
                ' cells such as tubings and FBV are appended as they are.
                If Not IsDBNull(dtVisitDialInfo.Rows(0)("DVC_LDMACHINE")) Then
                    strHTML.AppendLine("" & HttpUtility.HtmlEncode(IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVC_LDMACHINE")), dtVisitDialInfo.Rows(0)("DVC_LDMACHINE"), "--")) & "")
                ElseIf dtPreviousDialDetails.Rows.Count > 0 Then
                    strHTML.AppendLine("" & HttpUtility.HtmlEncode(IIf(Not IsDBNull(dtPreviousDialDetails.Rows(0)("EQ_NAME")), dtPreviousDialDetails.Rows(0)("EQ_NAME"), "--")) & "")
                Else
                    strHTML.AppendLine("--")
                End If
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Blood tubings</td>")
                strHTML.AppendLine("<td>")
                If Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDBLOODTUBINGS")) Then
                    strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDBLOODTUBINGS")), dtVisitDialInfo.Rows(0)("DVN_LDBLOODTUBINGS"), "--") & "")
                ElseIf dtPreviousDialDetails.Rows.Count > 0 Then
                    strHTML.AppendLine("" & IIf(Not IsDBNull(dtPreviousDialDetails.Rows(0)("Dun_Bloodtubings")), dtPreviousDialDetails.Rows(0)("Dun_Bloodtubings"), "--") & "")
                Else
                    strHTML.AppendLine("--")
                End If
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("</tr>")

                strHTML.AppendLine("<tr>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Post HD Weight</td>")
                strHTML.AppendLine("<td>")
                ' Same rule as the pre-weight. For example, a stored 0 renders as "--  Kg", with
                ' two spaces before the unit.
                strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDPOSTWGT")) AndAlso dtVisitDialInfo.Rows(0)("DVN_LDPOSTWGT") > 0, dtVisitDialInfo.Rows(0)("DVN_LDPOSTWGT"), "--") & "  Kg")
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Dialyzer</td>")
                strHTML.AppendLine("<td>")
                If Not IsDBNull(dtVisitDialInfo.Rows(0)("Dvc_Lddialyzerbrand")) Then
                    strHTML.AppendLine("" & HttpUtility.HtmlEncode(IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("Dvc_Lddialyzerbrand")), dtVisitDialInfo.Rows(0)("Dvc_Lddialyzerbrand"), "--")) & "")
                ElseIf dtPreviousDialDetails.Rows.Count > 0 Then
                    strHTML.AppendLine("" & HttpUtility.HtmlEncode(IIf(Not IsDBNull(dtPreviousDialDetails.Rows(0)("DBC_DESC")), dtPreviousDialDetails.Rows(0)("DBC_DESC"), "--")) & "")
                Else
                    strHTML.AppendLine("--")
                End If
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("FBV</td>")
                strHTML.AppendLine("<td>")
                If Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDFBV")) Then
                    strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDFBV")), dtVisitDialInfo.Rows(0)("DVN_LDFBV"), "--") & "")
                ElseIf dtPreviousDialDetails.Rows.Count > 0 Then
                    strHTML.AppendLine("" & IIf(Not IsDBNull(dtPreviousDialDetails.Rows(0)("Dun_Fbv")), dtPreviousDialDetails.Rows(0)("Dun_Fbv"), "--") & "")
                Else
                    strHTML.AppendLine("--")
                End If
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("</tr>")

                strHTML.AppendLine("<tr>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Pre HD BP</td>")
                strHTML.AppendLine("<td>")
                ' Systolic and diastolic are checked separately, so a missing diastolic yields
                ' something like "140 / -- mmHg".
                strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_PRELDSBP")) AndAlso dtVisitDialInfo.Rows(0)("DVN_PRELDSBP") > 0, dtVisitDialInfo.Rows(0)("DVN_PRELDSBP"), "--") & " / ")
                strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_PRELDDBP")) AndAlso dtVisitDialInfo.Rows(0)("DVN_PRELDDBP") > 0, dtVisitDialInfo.Rows(0)("DVN_PRELDDBP"), "--") & " mmHg")
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Dialyzer Type</td>")
                strHTML.AppendLine("<td>")
                If Not IsDBNull(dtVisitDialInfo.Rows(0)("DVC_LDDIALYSERTYPE")) Then
                    strHTML.AppendLine("" & HttpUtility.HtmlEncode(IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVC_LDDIALYSERTYPE")), dtVisitDialInfo.Rows(0)("DVC_LDDIALYSERTYPE"), "--")) & "")
                ElseIf dtPreviousDialDetails.Rows.Count > 0 Then
                    strHTML.AppendLine("" & HttpUtility.HtmlEncode(IIf(Not IsDBNull(dtPreviousDialDetails.Rows(0)("DTC_DESC")), dtPreviousDialDetails.Rows(0)("DTC_DESC"), "--")) & "")
                Else
                    strHTML.AppendLine("--")
                End If
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Out HD Count</td>")
                strHTML.AppendLine("<td>")
                ' Unlike the other numeric cells, a null or non-positive outside-HD count prints
                ' "0" rather than "--".
                strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DPN_OUTSIDEHDCOUNT")) AndAlso dtVisitDialInfo.Rows(0)("DPN_OUTSIDEHDCOUNT") > 0, dtVisitDialInfo.Rows(0)("DPN_OUTSIDEHDCOUNT"), "0"))
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("</tr>")

                strHTML.AppendLine("<tr>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Post HD BP</td>")
                strHTML.AppendLine("<td style='text-align:left;'>")
                strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDSBP")) AndAlso dtVisitDialInfo.Rows(0)("DVN_LDSBP") > 0, dtVisitDialInfo.Rows(0)("DVN_LDSBP"), "--") & " / ")
                strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDDBP")) AndAlso dtVisitDialInfo.Rows(0)("DVN_LDDBP") > 0, dtVisitDialInfo.Rows(0)("DVN_LDDBP"), "--") & " mmHg")
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Reuse No</td>")
                strHTML.AppendLine("<td>")
                If Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDREUSENO")) Then
                    strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVN_LDREUSENO")), dtVisitDialInfo.Rows(0)("DVN_LDREUSENO"), "--") & "")
                ElseIf dtPreviousDialDetails.Rows.Count > 0 Then
                    ' Only this fallback numeric also requires a value greater than zero. The
                    ' visit-side reuse number above prints any non-null value, including 0.
                    strHTML.AppendLine("" & IIf(Not IsDBNull(dtPreviousDialDetails.Rows(0)("DVN_PDREUSENO")) AndAlso dtPreviousDialDetails.Rows(0)("DVN_PDREUSENO") > 0, dtPreviousDialDetails.Rows(0)("DVN_PDREUSENO"), "--") & "")
                Else
                    strHTML.AppendLine("--")
                End If
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("<td>")
                strHTML.AppendLine("Last Dialysis Date</td>")
                strHTML.AppendLine("<td>")
                If Not IsDBNull(dtVisitDialInfo.Rows(0)("DVD_LDDATE")) Then
                    ' IIf evaluates both of its arguments, so CDate runs even before the choice is
                    ' made. The enclosing IsDBNull check is what keeps a null from reaching CDate
                    ' here. Dates render as day/month/year, for example 05/03/2024.
                    strHTML.AppendLine("" & IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVD_LDDATE")), _genFn.GetDateString(CDate(dtVisitDialInfo.Rows(0)("DVD_LDDATE")), "dd/MM/yyyy"), "--") & "")
                ElseIf dtPreviousDialDetails.Rows.Count > 0 Then
                    strHTML.AppendLine("" & IIf(Not IsDBNull(dtPreviousDialDetails.Rows(0)("Dvd_Lddate")), _genFn.GetDateString(CDate(dtPreviousDialDetails.Rows(0)("Dvd_Lddate")), "dd/MM/yyyy"), "--") & "")
                Else
                    strHTML.AppendLine("--")
                End If
                strHTML.AppendLine("</td>")
                strHTML.AppendLine("</tr>")
                strHTML.AppendLine("</table>")
                ' String.Replace swaps every occurrence of the token, so a template holding it
                ' twice gets the table twice.
                _FileData = _FileData.Replace("[LastDialysisInfo]", strHTML.ToString)
                strHTML.Clear()
                ' The Subjective section appears only when the text is non-null and non-blank
                ' after trimming. Whitespace-only text is treated like null and removes the token.
                If Not IsDBNull(dtVisitDialInfo.Rows(0)("DVC_SUBJECTIVE")) AndAlso dtVisitDialInfo.Rows(0)("DVC_SUBJECTIVE").ToString().Trim().Length > 0 Then
                    strHTML.AppendLine("<h2 class='PrintSubTitle'>Subjective</h2>")
                    strHTML.AppendLine("<table>")
                    strHTML.AppendLine("<tr>")
                    strHTML.AppendLine("<td>")
                    ' The subjective note is free text, so it is HtmlEncoded before insertion.
                    ' Markup typed into the note shows as literal text instead of altering the
                    ' page.
                    strHTML.AppendLine("" & HttpUtility.HtmlEncode(IIf(Not IsDBNull(dtVisitDialInfo.Rows(0)("DVC_SUBJECTIVE")), dtVisitDialInfo.Rows(0)("DVC_SUBJECTIVE"), "--")) & "")
                    strHTML.AppendLine("</tr>")
                    strHTML.AppendLine("</table>")
                    ' Only the placeholder is swapped. The surrounding template text stays
                    ' unchanged.
                    _FileData = _FileData.Replace("[Subjective]", strHTML.ToString)
                Else
                    _FileData = _FileData.Replace("[Subjective]", String.Empty)
                End If
                strHTML.Clear()
            Catch ex As Exception
                ' The log line records the method name, the exception message and the raw request
                ' URL. Any token not yet replaced when the exception occurred stays in the
                ' template as literal text.
                _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl, ex, "", "")
            End Try
        Else
            ' With no visit row, both placeholders are removed so no bracketed tokens are left in
            ' the printed output.
            _FileData = _FileData.Replace("[Subjective]", "")
            _FileData = _FileData.Replace("[LastDialysisInfo]", "")
        End If
    End Sub

End Class
