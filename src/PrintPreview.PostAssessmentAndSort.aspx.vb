' Builds the post-assessment section of a dialysis print preview as an HTML fragment and puts it
' in place of the [PostAssessment] token in a template string the caller passes by reference. The
' VisitNo request value drives four DialysisBLL lookups: end time, staff list, the post-assessment
' row and the next dialysis date. Their results are added in order to one StringBuilder and then
' swapped into the template in a single Replace. The sort button reloads one of three reports,
' chosen by the value held in the hidden report-type field.
Imports Cylaza.Mediware.CAS.Domain

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

#Region "HDPostAssessment"

    ''' <summary>
    ''' _FileData is changed only by the Replace in either branch at the end, so the caller gets the
    ''' token replaced or removed on success. If an exception is thrown before that point, the catch
    ''' logs it and the template still holds the literal [PostAssessment] text.
    ''' </summary>
    Private Sub HdSummaryPostAssessmentReading(ByRef _FileData As String)
        Dim objDialBLL As New DialysisBLL
        Dim dtPostAssessment As New DataTable
        Dim strBf As New System.Text.StringBuilder
        Try
            strBf.Clear()
            Dim strEndTime As String = ""
            Dim strStaffCode As String = ""
            Dim strStaffName As String = ""
            ' Trim is called on the raw request value, so a request without VisitNo throws at once
            ' and goes straight to the catch.
            Dim dtEndTime As DataTable = objDialBLL.getDialEndTime(Request("VisitNo").Trim)
            ' The staff table is fetched once here, and the staff name is then looked up in memory
            ' with DataTable.Select.
            Dim dtStaff As DataTable = (New DialysisBLL).GetDialysisStaff("", "")

            ' The heading and the end-time line are written whenever the end-time table exists,
            ' even if it has no rows. In that case both the end time and the user print as blank
            ' text.
            If Not IsNothing(dtEndTime) Then
                strBf.AppendLine("<h2 class='PrintSubTitle'>Post Assessment</h2>")
                If dtEndTime.Rows.Count > 0 Then
                    strEndTime = dtEndTime.Rows(0)("EndTime").ToString
                    strStaffCode = dtEndTime.Rows(0)("DVC_ENDSTAFFCODE").ToString
                End If
                ' The lookup runs only for a non-blank staff code, and the description of the
                ' first matching staff row is used.
                If Not IsNothing(strStaffCode) AndAlso strStaffCode.Trim.Length > 0 AndAlso Not IsNothing(dtStaff) Then
                    Dim drStaff As DataRow() = dtStaff.Select("[ST_CODE]='" & strStaffCode & "'")
                    If Not IsNothing(drStaff) AndAlso drStaff.Count > 0 Then
                        strStaffName = drStaff(0)("STC_DESC").ToString
                    End If
                End If
                ' Values from the database are HTML-encoded because the fragment is inserted into
                ' the page as raw markup.
                strBf.AppendLine("<b>Dialysis End Time - " & Server.HtmlEncode(strEndTime) & "</b>")
                strBf.AppendLine(" , <b>User - " & Server.HtmlEncode(strStaffName) & "</b>")
            End If

            ' The heading and end-time text already in strBf are kept only if this table has rows.
            ' Otherwise the else branch removes the token and that text is dropped.
            dtPostAssessment = objDialBLL.GetHDPostAssessmentDT(Request("VisitNo"))
            If dtPostAssessment.Rows.Count > 0 Then
                With dtPostAssessment
                    strBf.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("Weight</td>")
                    strBf.AppendLine("<td>")
                    ' Each vital sign follows the same rule: it prints only when it is not DBNull
                    ' and is greater than zero, and otherwise prints "--". For example, a weight
                    ' of 62.5 prints "62.5 Kg", while 0 or NULL prints "-- Kg". AndAlso stops the
                    ' greater-than comparison from being reached on DBNull.
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPN_LDPREWGT")) AndAlso .Rows(0)("HPN_LDPREWGT") > 0, .Rows(0)("HPN_LDPREWGT"), "--") & " Kg")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("Temperature</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPN_TEMPRATURE")) AndAlso .Rows(0)("HPN_TEMPRATURE") > 0, .Rows(0)("HPN_TEMPRATURE"), "--") & " <sup>o</sup>F")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("Weight loss</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPN_LDPOSTWGT")) AndAlso .Rows(0)("HPN_LDPOSTWGT") > 0, .Rows(0)("HPN_LDPOSTWGT"), "--") & " Kg")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("Pulse</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPN_PULSE")) AndAlso .Rows(0)("HPN_PULSE") > 0, .Rows(0)("HPN_PULSE"), "--") & " /min")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("Lying BP</td>")
                    strBf.AppendLine("<td>")
                    ' Systolic and diastolic are checked on their own, so a row can print "120
                    ' SBP" followed by "-- DBP". Because the two parts are on separate source
                    ' lines, they appear with whitespace between them inside one cell.
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPN_LDSBP")) AndAlso .Rows(0)("HPN_LDSBP") > 0, .Rows(0)("HPN_LDSBP"), "--") & " SBP")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPN_LDDBP")) AndAlso .Rows(0)("HPN_LDDBP") > 0, .Rows(0)("HPN_LDDBP"), "--") & " DBP")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("Sitting Bp</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("Hpn_Sisbp")) AndAlso .Rows(0)("Hpn_Sisbp") > 0, .Rows(0)("Hpn_Sisbp"), "--") & " SBP")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("Hpn_Sidbp")) AndAlso .Rows(0)("Hpn_Sidbp") > 0, .Rows(0)("Hpn_Sidbp"), "--") & " DBP")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("Standing BP</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("Hpn_Stsbp")) AndAlso .Rows(0)("Hpn_Stsbp") > 0, .Rows(0)("Hpn_Stsbp"), "--") & " SBP")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("Hpn_Stdbp")) AndAlso .Rows(0)("Hpn_Stdbp") > 0, .Rows(0)("Hpn_Stdbp"), "--") & " DBP")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("Respiration</td>")
                    strBf.AppendLine("<td>")
                    ' This row holds three label/value pairs, so it has six cells, while the rows
                    ' above have four. The rows below use colspans that add up to six (1+3+1+1,
                    ' 1+5 and 6) to line up with it.
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPN_RESPIRATION")) AndAlso .Rows(0)("HPN_RESPIRATION") > 0, .Rows(0)("HPN_RESPIRATION"), "--") & " /min")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("Nurses Notes</td>")
                    strBf.AppendLine("<td>")
                    ' Notes print "--" when they are NULL or only whitespace, and are encoded
                    ' because they are free text.
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPC_NURSINGNOTES")) AndAlso .Rows(0)("HPC_NURSINGNOTES").ToString.Trim.Length > 0, Server.HtmlEncode(.Rows(0)("HPC_NURSINGNOTES").ToString), "--") & "")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>Blood Transfusion Details")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td colspan='3'>")
                    ' The text fields from here on are checked only for DBNull. An empty string
                    ' therefore leaves the cell empty instead of showing "--".
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPC_TRANSFUSIONDETAILS")), Server.HtmlEncode(.Rows(0)("HPC_TRANSFUSIONDETAILS").ToString), "--") & "")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td>Heparin(IU/mL)</td>")
                    strBf.AppendLine("<td>")
                    ' Unlike the vital signs, a heparin quantity of zero is printed as it is.
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPN_HEPARINQTY")), Server.HtmlEncode(.Rows(0)("HPN_HEPARINQTY").ToString), "--") & "")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>Urine OutPut Details")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td colspan='5'>")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("HPC_URINEOUTPUTDETAILS")), Server.HtmlEncode(.Rows(0)("HPC_URINEOUTPUTDETAILS").ToString), "--") & "")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>Procedure Done By")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td colspan='5'>")
                    strBf.AppendLine("" & IIf(Not IsDBNull(.Rows(0)("DOC_NAME")), Server.HtmlEncode(.Rows(0)("DOC_NAME").ToString), "--") & "")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("<tr>")
                    ' This full-width cell contains a two-column layout, with the final status on
                    ' the left and the next dialysis date floated right.
                    strBf.AppendLine("<td colspan='6'>")
                    strBf.AppendLine("<table style='width: 100%;'>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("<table style='width: 100%;float: left;'>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>")
                    strBf.AppendLine("<h2 class='PrintSubTitle'>Final Status</h2>")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("<tr>")
                    strBf.AppendLine("<td>")
                    ' A status code other than these five, or none yet, prints nothing and
                    ' leaves the cell blank.
                    Select Case .Rows(0)("HPC_FINALSTATUS").ToString
                        Case "NON"
                            strBf.AppendLine("None")
                        Case "CGH"
                            strBf.AppendLine("Can go home")
                        Case "ADN"
                            strBf.AppendLine("Admission")
                        Case "REO"
                            strBf.AppendLine("Refer to emergency for observetion")
                        Case "RPN"
                            strBf.AppendLine("Report to physican/nephorologist")
                    End Select
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("</table>")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("<td>")
                    Dim strNextDate As String = ""
                    ' The next-date block is written only when the returned string is not blank.
                    ' If it is blank, the right-hand cell stays empty but is still closed below.
                    strNextDate = objDialBLL.GetNextDialysisDate(Request("VisitNo"))
                    If strNextDate.Trim.Length > 0 Then
                        strBf.AppendLine("<table style='float: right;'>")
                        strBf.AppendLine("<tr>")
                        strBf.AppendLine("<td>")
                        strBf.AppendLine("<h2 class='PrintSubTitle'>Next dialysis date</h2>")
                        strBf.AppendLine("</td>")
                        strBf.AppendLine("</tr>")
                        strBf.AppendLine("<tr>")
                        strBf.AppendLine("<td>")
                        strBf.AppendLine("" & Server.HtmlEncode(strNextDate) & "")
                        strBf.AppendLine("</td>")
                        strBf.AppendLine("</tr>")
                        strBf.AppendLine("</table>")
                    End If
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("</table>")
                    strBf.AppendLine("</td>")
                    strBf.AppendLine("</tr>")
                    strBf.AppendLine("</table>")
                End With
                ' String.Replace swaps every copy of the token, and the builder is cleared once
                ' its text has been used.
                _FileData = _FileData.Replace("[PostAssessment]", strBf.ToString)
                strBf.Clear()
            Else
                ' With no post-assessment row, the token is removed so it does not show in the
                ' printout.
                _FileData = _FileData.Replace("[PostAssessment]", "")
            End If
        Catch ex As Exception
            ' The method name, message and raw URL are written to the log, and the exception is
            ' swallowed so the rest of the preview still renders.
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Only "DL_PRECORD" and "DL_HDINVTREATMENTS" are matched exactly. Any other value, including
    ''' an empty field, loads the dialysis summary.
    ''' </summary>
    Protected Sub btSort_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSort.ServerClick
        If hidReportType.Value = "DL_PRECORD" Then
            LoadHDPatientRecords()
        ElseIf hidReportType.Value = "DL_HDINVTREATMENTS" Then
            LoadPatientWiseHDInvestTreatments()
        Else
            LoadDialysisSummary()
        End If
    End Sub

End Class
