' Builds the hemodialysis summary print preview for one patient over a date range. It reads the
' HDSummary.html template from the site's html folder and passes it through the hospital and
' patient detail steps. It then renders the patient's dialysis sessions as an HTML table in place
' of the [HDPatientRecord] token, blanks the other section tokens, runs the dialyser usage step
' and writes the result into PrintAreaDiv. The dates come from the hidden fields hidFdte and
' hidTdte as dd/MM/yyyy, and the patient number comes from the Pt_No request value.
Imports System.Web
Imports System.Web.UI
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Text
Imports Cylaza.Sysatro.PdfGenerator
Imports System.Globalization

Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Produces the record table for the preview page. Every step that can fail inside the Try is
    ''' logged rather than rethrown, so a failure leaves PrintAreaDiv as it was instead of breaking
    ''' the page.
    ''' </summary>
    Private Sub LoadHDPatientRecords()
        '  this add for Hemodialysis Summary Printing
        Dim templateContents As String = ""
        Dim dialysis As DialysisBLL
        Dim strContent As New StringBuilder
        Dim fromDate As DateTime
        Dim toDate As DateTime
        dialysis = New DialysisBLL
        ' Both dates are parsed before any validation, so the From and To labels below are filled
        ' even when the method later exits early because a field is empty.
        _genFn.ConvertToDate(hidFdte.Value, fromDate, "dd/MM/yyyy")
        _genFn.ConvertToDate(hidTdte.Value, toDate, "dd/MM/yyyy")
        ' The invariant culture keeps the slashes literal, so the labels read like 05/03/2024
        ' whatever the server culture's date separator is.
        lblFrom.InnerHtml = fromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        lblTo.InnerHtml = toDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        Try
            Dim streader As StreamReader
            Dim fi As FileInfo
            Dim path As String
            ' The template path is built from the application root. If HDSummary.html is missing,
            ' OpenText throws and the catch block only logs it.
            path = Server.MapPath("~") & "\html\"
            fi = New FileInfo(path & "HDSummary.html")
            streader = fi.OpenText()
            ' The whole template is HTML-decoded once, so encoded entities in the file become real
            ' markup before tokens are replaced and the result is assigned as InnerHtml.
            templateContents = Server.HtmlDecode(streader.ReadToEnd())
            streader.Close()

            ' Hospital and patient details are applied before the input checks. When the checks
            ' below exit, PrintAreaDiv is never assigned, so that work is not shown.
            _genFn.HospitalInformation(templateContents, "")
            PatientDetails(templateContents, "PR")

            Dim dvm As DataRow
            Dim rowIndex As Integer

            strContent.Clear()
            ' VB's Or evaluates all three tests. A missing Pt_No gives Nothing, which VB's string
            ' comparison treats as equal to "", so it exits here like an empty value.
            If hidFdte.Value = "" Or hidTdte.Value = "" Or Request("Pt_No") = "" Then
                Exit Sub
            End If
            ' Equal dates pass this check, so a single-day range such as 05/03/2024 to 05/03/2024
            ' is allowed.
            If fromDate > toDate Then
                _genFn.RunScript(Me, "ShowError('Warning','From Date Must Be Less Than To Date ');", True)
                Exit Sub
            End If

            Dim dialysisranges As DataTable
            ' A Nothing result and an empty table are handled the same way below: the
            ' [HDPatientRecord] token is removed and no heading is printed.
            dialysisranges = dialysis.GetDialysisRecords(Request("Pt_No"), fromDate, toDate)
            If Not dialysisranges Is Nothing Then
                If dialysisranges.Rows.Count > 0 Then
                    ' The 21 header cells must stay in the same order as the 21 cells each loop
                    ' pass appends. Every If/Else in the loop appends exactly one td, so adding or
                    ' removing a column means changing both places.
                    strContent.AppendLine("<h2 class='PrintSubTitle'>Dialysis Patient Record</h2>")
                    strContent.AppendLine("<table style='width: 100%;text-align:center;' class='CommonTable'>")
                    strContent.AppendLine("<tr>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Date</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "SN</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Dialyzer Type</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "No.Use</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Dialysis Fluid</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Bleeding/Fluid Loss</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Vascular Accesses</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Pre HD Wt.</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Post HD Wt.</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Pre HD BP</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Post HD BP</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Edema</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Dry Wt.</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Duration(Hrs)</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Conductivity</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Dialysate K+</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "UF</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Heparin(IU/mL)</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "EPO</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "IRON(mg)</td>")
                    strContent.AppendLine("<td style='white-space:wrap'>" & "Remarks</td>")
                    strContent.AppendLine("</tr>")
                    ' Rows are rendered in the order GetDialysisRecords returns them. The preview
                    ' does no sorting of its own.
                    For rowIndex = 0 To dialysisranges.Rows.Count - 1
                        dvm = dialysisranges.Rows(rowIndex)
                        strContent.AppendLine("<tr>")
                        If Not IsDBNull(dvm("DVD_DATE")) Then
                            ' The date is not HTML-encoded because its formatted text holds only
                            ' digits and slashes. Missing values in this and several other columns
                            ' show a dash.
                            strContent.AppendLine("<td style='white-space:wrap'>" & CDate(dvm("DVD_DATE")).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If
                        ' SN is the row's 1-based position in the result rather than a stored
                        ' value. For example, the third row returned gets 3.
                        strContent.AppendLine("<td style='white-space:wrap'>" & (rowIndex + 1).ToString & "</td>")
                        If Not IsDBNull(dvm("DTC_DESC")) Then
                            ' Stored values are HTML-encoded so characters such as < or & in free
                            ' text print as text instead of being read as markup.
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DTC_DESC")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If
                        If Not IsDBNull(dvm("DVN_LDREUSENO")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DVN_LDREUSENO")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If
                        If Not IsDBNull(dvm("DPC_BATHCOND")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DPC_BATHCOND")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If
                        ' An empty bleeding or fluid-loss value prints NIL, like edema below.
                        ' Other columns use a dash or an empty cell, so each column's filler text
                        ' differs.
                        If Not IsDBNull(dvm("HPC_BLEEDFLUIDLOSS")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("HPC_BLEEDFLUIDLOSS")) & "</td>")
                        Else
                            strContent.AppendLine("<td>NIL</td>")
                        End If
                        If Not IsDBNull(dvm("DPC_ACC_TYPE")) Then
                            Dim accessTypes As DataTable

                            ' This runs one extra lookup per session that has an access type. Only
                            ' ASC_DESC from the first returned row is shown, and a lookup with no
                            ' rows gives an empty cell.
                            accessTypes = dialysis.GetAllAccessTypes(dvm("DPC_ACC_TYPE"))
                            If Not accessTypes Is Nothing AndAlso accessTypes.Rows.Count > 0 Then
                                strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(accessTypes.Rows(0)("ASC_DESC")) & "</td>")
                            Else
                                strContent.AppendLine("<td></td>")
                            End If
                        Else
                            strContent.AppendLine("<td></td>")
                        End If

                        If Not IsDBNull(dvm("DPN_OBPREWGT")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DPN_OBPREWGT")) & "</td>")
                        Else
                            strContent.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dvm("HPN_LDPREWGT")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("HPN_LDPREWGT")) & "</td>")
                        Else
                            strContent.AppendLine("<td></td>")
                        End If
                        ' The two readings are shown joined by a hyphen, so 140 and 90 print as
                        ' 140-90. If either reading is missing, the whole cell is left empty
                        ' rather than half filled.
                        If Not IsDBNull(dvm("DPN_OBSBP")) AndAlso Not IsDBNull(dvm("DPN_OBDBP")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DPN_OBSBP")) & "-" & HttpUtility.HtmlEncode(dvm("DPN_OBDBP")) & "</td>")
                        Else
                            strContent.AppendLine("<td></td>")
                        End If
                        ' This applies the same pairing rule to the second pair of readings for
                        ' the Post HD BP column.
                        If Not IsDBNull(dvm("HPN_LDSBP")) AndAlso Not IsDBNull(dvm("HPN_LDDBP")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("HPN_LDSBP")) & "-" & HttpUtility.HtmlEncode(dvm("HPN_LDDBP")) & "</td>")
                        Else
                            strContent.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dvm("DPC_EDEMA")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DPC_EDEMA")) & "</td>")
                        Else
                            strContent.AppendLine("<td>NIL</td>")
                        End If
                        If Not IsDBNull(dvm("DPN_DRYWEIGHT")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DPN_DRYWEIGHT")) & "</td>")
                        Else
                            strContent.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dvm("DPN_DURATION")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DPN_DURATION")) & "</td>")
                        Else
                            strContent.AppendLine("<td></td>")
                        End If
                        If Not IsDBNull(dvm("DPN_CONDUCTIVITY")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DPN_CONDUCTIVITY")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If
                        If Not IsDBNull(dvm("DPC_DIALYSATEKPLUS")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("DPC_DIALYSATEKPLUS")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If
                        If Not IsDBNull(dvm("HPC_UFTAKEN")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("HPC_UFTAKEN")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If

                        If Not IsDBNull(dvm("HPN_HEPARINQTY")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("HPN_HEPARINQTY")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If

                        If Not IsDBNull(dvm("HPN_EPO")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("HPN_EPO")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If
                        If Not IsDBNull(dvm("HPN_IRON")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("HPN_IRON")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If
                        ' The nursing notes fill the Remarks column, which is the last of the 21
                        ' cells, before the row is closed.
                        If Not IsDBNull(dvm("HPC_NURSINGNOTES")) Then
                            strContent.AppendLine("<td style='white-space:wrap'>" & HttpUtility.HtmlEncode(dvm("HPC_NURSINGNOTES")) & "</td>")
                        Else
                            strContent.AppendLine("<td>-</td>")
                        End If

                        strContent.AppendLine("</tr>")
                    Next

                    strContent.AppendLine("</table>")
                    ' String.Replace substitutes every occurrence of the token, so a template that
                    ' repeats [HDPatientRecord] gets the table in each place.
                    templateContents = templateContents.Replace("[HDPatientRecord]", strContent.ToString)
                Else
                    templateContents = templateContents.Replace("[HDPatientRecord]", "")

                End If
            Else
                templateContents = templateContents.Replace("[HDPatientRecord]", "")
            End If
            ' The summary prints only the record table and dialyser usage. Every other section
            ' token is replaced with nothing so no bracketed token text appears on the printed
            ' page.
            templateContents = templateContents.Replace("[HDInvestigations]", "")
            templateContents = templateContents.Replace("[HDPrescription]", "")
            templateContents = templateContents.Replace("[Diagnosis]", "")
            templateContents = templateContents.Replace("[Objective]", "")
            templateContents = templateContents.Replace("[AccessStatus]", "")
            templateContents = templateContents.Replace("[Plan]", "")
            templateContents = templateContents.Replace("[AntiCoagulation]", "")
            templateContents = templateContents.Replace("[Medication]", "")
            templateContents = templateContents.Replace("[FlowSheetReadings]", "")
            templateContents = templateContents.Replace("[PostAssessment]", "")
            templateContents = templateContents.Replace("[LastDialysisInfo]", "")
            templateContents = templateContents.Replace("[Subjective]", "")
            templateContents = templateContents.Replace("[Commorbidities]", "")
            templateContents = templateContents.Replace("[Vaccination]", "")


            ' The dialyser usage step runs after all tokens above are settled and before the
            ' template is written to the page.
            HdSummaryDialyserUsage(templateContents)

            strContent.Clear()
            ' This is the only place the print area is filled, so any early exit or exception
            ' above leaves it untouched.
            PrintAreaDiv.InnerHtml = templateContents
            ' The datepick script is registered after the content is set, so it runs on the page
            ' that holds the rendered template.
            _genFn.RunScript(Me, "datepick();", True)

        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. The exception is swallowed, so the page still renders without the summary.
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

End Class
