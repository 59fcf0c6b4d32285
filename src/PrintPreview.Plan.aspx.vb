' Builds the HTML for the haemodialysis plan sections of a print preview and substitutes it into a
' page template that is passed in by reference. A single plan row, fetched for the request's
' VisitNo, feeds four blocks in turn: Objective, Access Status, Access Plan and Anticoagulation.
' Each block is written into one StringBuilder, which is cleared between blocks, and the result is
' swapped in for that block's bracketed placeholder. Further lookups on the same DialysisBLL
' supply checklist rows, staff names, machine details and heparin type descriptions. When no plan
' row exists, the four placeholders are blanked; any exception is logged rather than rethrown, and
' any placeholders not yet replaced stay in the template.
Imports System.Text

Imports System.IO
Imports Cylaza.Sysatro.PdfGenerator
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Domain
Partial Public Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Works on the caller's template in place. Each section is committed with String.Replace as
    ''' soon as it is built, so if an exception is thrown partway, the sections already replaced
    ''' keep their HTML and the later placeholders remain as literal tokens. Every occurrence of a
    ''' placeholder is replaced, not only the first.
    ''' </summary>
    Private Sub HdSummaryPlan(ByRef _FileData As String)
        Dim _dialysisPlan As New DataTable
        Dim _dialysisBll As New DialysisBLL
        Dim strBuild As New StringBuilder
        Dim _strComments As String = ""
        Try
            ' VisitNo is read from the request collection, and the same value keys every lookup
            ' below, so all sections describe one visit.
            _dialysisPlan = _dialysisBll.GetDialysisPlan(Request("VisitNo"))
            ' Only the first row is read; any further rows returned for the visit are ignored.
            If _dialysisPlan.Rows.Count > 0 Then
                With _dialysisPlan
                    ' Clear runs at the start of each section so that no HTML from the previous
                    ' section leaks into the next placeholder.
                    strBuild.Clear()
                    strBuild.AppendLine("<h2 class='PrintSubTitle'>Objective</h2>")
                    strBuild.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    ' The outer table has a single row and cell. That cell holds this vitals table
                    ' and, beneath it, the O001 checklist table built further down.
                    strBuild.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    'Row 1 Col 1
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Pre HD weight</td>")
                    strBuild.AppendLine("<td>")
                    ' Numeric vitals follow one rule: the value prints only when it is not DBNull
                    ' and is greater than zero, otherwise "--". The unit is appended either way,
                    ' so 72.5 gives "72.5 Kg", while 0, a negative or a null gives "-- Kg".
                    ' AndAlso keeps the > 0 comparison from running on DBNull.
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_OBPREWGT")) = False AndAlso .Rows(0)("DPN_OBPREWGT") > 0, .Rows(0)("DPN_OBPREWGT"), "--") & " Kg")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    'Row 2 Col 1
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Weight gain</td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_OBWGTGAIN")) = False AndAlso .Rows(0)("DPN_OBWGTGAIN") > 0, .Rows(0)("DPN_OBWGTGAIN"), "--") & " Kg")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    'Row 3 Col 1
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("BP</td>")
                    strBuild.AppendLine("<td>")
                    ' Blood pressure is printed only when both systolic and diastolic are present;
                    ' for example, 130 and 85 give "130 / 85 mmHg". If either is null the cell
                    ' stays empty rather than showing "--", and no > 0 check is applied.
                    If IsDBNull(.Rows(0)("DPN_OBSBP")) = False AndAlso IsDBNull(.Rows(0)("DPN_OBDBP")) = False Then
                        _strComments = _strComments & .Rows(0)("DPN_OBSBP") & " / " & .Rows(0)("DPN_OBDBP") & " mmHg"
                    End If
                    ' _strComments is used only for this cell, so it holds at most the one BP
                    ' string.
                    strBuild.AppendLine("" & _strComments & "")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    'Row 4 Col 1
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Pulse</td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_OBDPPULSE")) = False AndAlso .Rows(0)("DPN_OBDPPULSE") > 0, .Rows(0)("DPN_OBDPPULSE"), "--") & " /min")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    'Row 5 Col 1
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Temperature</td>")
                    strBuild.AppendLine("<td>")
                    ' Follows the same null-or-non-positive rule as the rows above; the unit
                    ' renders as a superscript o followed by F.
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_OBTEMP")) = False AndAlso .Rows(0)("DPN_OBTEMP") > 0, .Rows(0)("DPN_OBTEMP"), "--") & " <sup>o</sup>F")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    'Row 6 Col 1
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Respiration</td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_OBRESP")) = False AndAlso .Rows(0)("DPN_OBRESP") > 0, .Rows(0)("DPN_OBRESP"), "--") & " /min")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    ' Closes the vitals table only; the outer cell stays open so the checklist can
                    ' be placed in it.
                    strBuild.AppendLine("</table>")

                    Dim _dtPreHdStatus As New DataTable
                    ' The "O001" argument selects which checklist rows are returned. Each row
                    ' supplies a question text (HQ_QUESTION) and a nullable boolean status. If the
                    ' list is empty, no checklist table is written at all.
                    _dtPreHdStatus = _dialysisBll.GetHDialysisPlanListDT(Request("VisitNo"), "O001")
                    If _dtPreHdStatus.Rows.Count > 0 Then
                        strBuild.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                        ' counter lays the questions out two per row: it counts cells in the
                        ' current row, and after the second cell the row is closed, a new one is
                        ' opened and counter resets. With three questions the output is Q1, Q2,
                        ' row break, Q3, and the </tr> after the loop ends the last row. With an
                        ' even count, the final break opens a row that the closing </tr> ends with
                        ' no cells.
                        Dim counter As Int32 = 0
                        strBuild.AppendLine("<tr>")
                        For i As Int32 = 0 To _dtPreHdStatus.Rows.Count - 1
                            counter = counter + 1
                            strBuild.AppendLine("<td>")
                            ' True renders a checked box and False an unchecked one; a DBNull
                            ' status renders no box at all, only the question text. Both tests
                            ' read the same column, because DataTable column lookup by name falls
                            ' back to case-insensitive matching.
                            If IsDBNull(_dtPreHdStatus.Rows(i)("statusvalue")) = False AndAlso _dtPreHdStatus.Rows(i)("statusvalue") = True Then
                                strBuild.AppendLine("<input type='checkbox' checked />")
                            ElseIf IsDBNull(_dtPreHdStatus.Rows(i)("STATUSVALUE")) = False AndAlso _dtPreHdStatus.Rows(i)("STATUSVALUE") = False Then
                                strBuild.AppendLine("<input type='checkbox'  />")
                            End If

                            ' Question text is HTML-encoded. Convert.ToString turns a DBNull into
                            ' an empty string, so a missing question leaves an empty label.
                            strBuild.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(_dtPreHdStatus.Rows(i)("HQ_QUESTION"))) & "")
                            strBuild.AppendLine("</td>")

                            ' A counter of 2 means this row now has its two cells.
                            If counter > 1 Then
                                strBuild.AppendLine("</tr>")
                                strBuild.AppendLine("<tr>")
                                counter = 0
                            End If
                        Next
                        strBuild.AppendLine("</tr>")
                        strBuild.AppendLine("</table>")
                    End If

                    ' Ends the outer cell, row and table opened at the top of the section. These
                    ' three closing tags must match the three opened before the vitals table, or
                    ' the surrounding template markup is unbalanced.
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")
                    strBuild.AppendLine("</table>")

                    ' Objective is committed to the template here, before the next section reuses
                    ' the builder.
                    _FileData = _FileData.Replace("[Objective]", strBuild.ToString())

                    strBuild.Clear()
                    strBuild.AppendLine("<h2 class='PrintSubTitle'>Access Status</h2>")
                    strBuild.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    ' Access Status uses a two-cell outer row. The left cell holds the access
                    ' details and staff names; the right cell, opened after the staff rows, holds
                    ' the A001 checklist.
                    strBuild.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    'Row 1 Col 1
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Access Type</td>")
                    strBuild.AppendLine("<td>")
                    ' Text fields use a different rule from the numeric ones: any non-null value
                    ' prints, HTML-encoded, and only DBNull becomes "--". There is no > 0 test, so
                    ' an empty string prints as an empty cell.
                    strBuild.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(.Rows(0)("ACESSDESC")) = False, .Rows(0)("ACESSDESC"), "--"))) & "")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    'Row 2 Col 1
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Site</td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(.Rows(0)("DPC_ACC_SITE")) = False, .Rows(0)("DPC_ACC_SITE"), "--"))) & "")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    'Row 3 Col 1
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Needle size</td>")
                    strBuild.AppendLine("<td>")
                    ' Both needle sizes share one cell, each prefixed with its letter, and a
                    ' missing or non-positive size prints "--". For example, 15 and 0 give "(A)15"
                    ' and "(V)--" on separate source lines, which the browser shows side by side
                    ' separated by a space.
                    strBuild.AppendLine("" & "(A)" & IIf(IsDBNull(.Rows(0)("DPN_NEEDLESICE_A")) = False AndAlso .Rows(0)("DPN_NEEDLESICE_A") > 0, .Rows(0)("DPN_NEEDLESICE_A"), "--") & "")
                    strBuild.AppendLine("" & "(V)" & IIf(IsDBNull(.Rows(0)("DPN_NEEDLESICE_V")) = False AndAlso .Rows(0)("DPN_NEEDLESICE_V") > 0, .Rows(0)("DPN_NEEDLESICE_V"), "--") & "")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")
                    'Row 4 Col 1


                    Dim _dtStaff As DataTable = New DialysisBLL().GetDialysisStaff("", "")
                    ' The three staff fields hold display names resolved from staff codes on the
                    ' plan row. Each stays empty when its code is null or matches no staff row, so
                    ' the cell prints blank rather than "--". The staff table is fetched once with
                    ' two empty arguments and filtered in memory.
                    Dim _avCannulated As String = ""
                    Dim _primingDoneBy As String = ""
                    Dim _catheterPreparedBy As String = ""
                    If Not IsDBNull(.Rows(0)("HDC_AVCANNULATEDBY")) AndAlso Not IsNothing(_dtStaff) Then
                        ' DataTable.Select takes a filter expression, so the code is quoted and
                        ' compared with ST_CODE, and only the first match's STC_DESC is used.
                        ' Select returns an empty array when nothing matches, so the Count test is
                        ' what decides whether a name is set.
                        Dim drs As DataRow() = _dtStaff.Select("[ST_CODE]='" & (.Rows(0)("HDC_AVCANNULATEDBY")) & "'")
                        If Not IsNothing(drs) Then
                            If drs.Count > 0 Then
                                _avCannulated = drs(0)("STC_DESC").ToString
                            End If
                        End If
                    End If
                    If Not IsDBNull(.Rows(0)("HDC_CATHETERPREPAREDBY")) AndAlso Not IsNothing(_dtStaff) Then
                        Dim drs As DataRow() = _dtStaff.Select("[ST_CODE]='" & (.Rows(0)("HDC_CATHETERPREPAREDBY")) & "'")
                        If Not IsNothing(drs) Then
                            If drs.Count > 0 Then
                                _catheterPreparedBy = drs(0)("STC_DESC").ToString
                            End If
                        End If
                    End If

                    If Not IsDBNull(.Rows(0)("HDC_PRIMINGDONEBY")) AndAlso Not IsNothing(_dtStaff) Then
                        Dim drs As DataRow() = _dtStaff.Select("[ST_CODE]='" & (.Rows(0)("HDC_PRIMINGDONEBY")) & "'")
                        If Not IsNothing(drs) Then
                            If drs.Count > 0 Then
                                _primingDoneBy = drs(0)("STC_DESC").ToString
                            End If
                        End If
                    End If

                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Av Cannulated By </td>")
                    strBuild.AppendLine("<td>")
                    ' Names are HTML-encoded. The rows print in the order cannulation, priming,
                    ' catheter preparation, regardless of the order in which the lookups ran
                    ' above.
                    strBuild.AppendLine("" & HttpUtility.HtmlEncode(_avCannulated) & "")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Priming Done By </td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & HttpUtility.HtmlEncode(_primingDoneBy) & "")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Catheter Prepared By </td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & HttpUtility.HtmlEncode(_catheterPreparedBy) & "")
                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    strBuild.AppendLine("</table>")
                    strBuild.AppendLine("</td>")
                    ' Closes the left details table and cell, then opens the right cell. If the
                    ' A001 list is empty, this cell stays empty but is still closed below.
                    strBuild.AppendLine("<td>")

                    Dim _dtHDStatus As DataTable
                    ' Uses the same two-per-row layout and True/False/DBNull rendering as the O001
                    ' checklist in the Objective section, with counterHD as the per-row cell
                    ' count.
                    _dtHDStatus = _dialysisBll.GetHDialysisPlanListDT(Request("VisitNo"), "A001")
                    If _dtHDStatus.Rows.Count > 0 Then
                        strBuild.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                        Dim counterHD As Int32 = 0

                        strBuild.AppendLine("<tr>")

                        For i As Int32 = 0 To _dtHDStatus.Rows.Count - 1
                            counterHD = counterHD + 1
                            strBuild.AppendLine("<td>")
                            If IsDBNull(_dtHDStatus.Rows(i)("statusvalue")) = False AndAlso _dtHDStatus.Rows(i)("statusvalue") = True Then
                                strBuild.AppendLine("<input type='checkbox' checked />")
                            ElseIf IsDBNull(_dtHDStatus.Rows(i)("statusvalue")) = False AndAlso _dtHDStatus.Rows(i)("statusvalue") = False Then
                                strBuild.AppendLine("<input type='checkbox'  />")
                            End If

                            strBuild.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(_dtHDStatus.Rows(i)("HQ_QUESTION"))) & "")
                            strBuild.AppendLine("</td>")

                            If counterHD > 1 Then
                                strBuild.AppendLine("</tr>")
                                strBuild.AppendLine("<tr>")
                                counterHD = 0
                            End If
                        Next
                        strBuild.AppendLine("</tr>")
                        strBuild.AppendLine("</table>")
                    End If

                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")
                    strBuild.AppendLine("</table>")

                    ' Access Status is committed before the builder is cleared for the plan
                    ' section.
                    _FileData = _FileData.Replace("[AccessStatus]", strBuild.ToString())

                    strBuild.Clear()
                    strBuild.AppendLine("<h2 class='PrintSubTitle'>Access Plan</h2>")
                    strBuild.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Bath Count</td>")
                    strBuild.AppendLine("<td>")
                    ' DPC_BATHCOND selects the radio button: "A" checks Acetate, "B" checks
                    ' Bicarbonate, and any other value or a null leaves both unchecked. Both
                    ' inputs are disabled, so they only display the stored choice.
                    If IsDBNull(.Rows(0)("DPC_BATHCOND")) = False AndAlso .Rows(0)("DPC_BATHCOND") = "A" Then
                        strBuild.AppendLine("<input id='rbnacetate' type='radio' disabled checked='checked'/>")
                    Else
                        strBuild.AppendLine("<input id='rbnacetate' disabled type='radio' />")
                    End If

                    strBuild.AppendLine("Acetate")
                    If IsDBNull(.Rows(0)("DPC_BATHCOND")) = False AndAlso .Rows(0)("DPC_BATHCOND") = "B" Then
                        strBuild.AppendLine("<input id='rbnBicar' type='radio' disabled checked='checked'/>")
                    Else
                        strBuild.AppendLine("<input id='rbnBicar' disabled type='radio' />")
                    End If

                    strBuild.AppendLine("Bicarbonate")
                    strBuild.AppendLine("</td>")

                    'Col 2
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Blood flow rate</td>")
                    strBuild.AppendLine("<td>")
                    ' Flow rates and duration follow the numeric rule: a value shows only when it
                    ' is non-null and above zero, and the unit is appended regardless. For
                    ' example, 300 gives "300 ml/min" and null gives "-- ml/min".
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_BLOODFLOWRATE")) = False AndAlso .Rows(0)("DPN_BLOODFLOWRATE") > 0, .Rows(0)("DPN_BLOODFLOWRATE"), "--") & " ml/min")

                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")
                    'Row 2
                    strBuild.AppendLine("<tr>")
                    strBuild.AppendLine("<td>")
                    'Col 1
                    strBuild.AppendLine("Duration</td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_DURATION")) = False AndAlso .Rows(0)("DPN_DURATION") > 0, .Rows(0)("DPN_DURATION"), "--") & " hrs")

                    strBuild.AppendLine("</td>")
                    'Col 2
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Dialysate flow rate</td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_DIALYSATEFLOWRATE")) = False AndAlso .Rows(0)("DPN_DIALYSATEFLOWRATE") > 0, .Rows(0)("DPN_DIALYSATEFLOWRATE"), "--") & " ml/min")

                    strBuild.AppendLine("</td>")
                    strBuild.AppendLine("</tr>")

                    Dim _dtMachineDetail As New DataTable
                    ' Machine and dialyzer details come from the visit record rather than the plan
                    ' row, with the second argument passed empty. Only the first returned row is
                    ' read.
                    _dtMachineDetail = _dialysisBll.GetDialysisVisits(Request("VisitNo"), "")

                    ' Everything down to the Edema row sits inside this test. When the visit
                    ' lookup returns no rows, the conductivity, dialysate K+ and edema rows are
                    ' omitted too, even though those three values come from the plan row.
                    If _dtMachineDetail.Rows.Count > 0 Then

                        strBuild.AppendLine("<tr>")


                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("Machine</td>")

                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(_dtMachineDetail.Rows(0)("EQ_NAME")) = False, _dtMachineDetail.Rows(0)("EQ_NAME"), "--"))) & "")

                        strBuild.AppendLine("</td>")
                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("Dialyzer</td>")
                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(_dtMachineDetail.Rows(0)("DBC_DESC")) = False, _dtMachineDetail.Rows(0)("DBC_DESC"), "--"))) & "")

                        strBuild.AppendLine("</td>")
                        strBuild.AppendLine("</tr>")

                        strBuild.AppendLine("<tr>")

                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("Dialyzer Type</td>")
                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(_dtMachineDetail.Rows(0)("DTC_DESC")) = False, _dtMachineDetail.Rows(0)("DTC_DESC"), "--"))) & "")

                        strBuild.AppendLine("</td>")
                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("Reuse No</td>")
                        strBuild.AppendLine("<td>")
                        ' Reuse number follows the numeric rule, so a value of 0 or null prints
                        ' "--". It is written without HTML encoding and without a unit.
                        strBuild.AppendLine("" & "" & IIf(IsDBNull(_dtMachineDetail.Rows(0)("DVN_PDREUSENO")) = False AndAlso _dtMachineDetail.Rows(0)("DVN_PDREUSENO") > 0, _dtMachineDetail.Rows(0)("DVN_PDREUSENO"), "--") & "")
                        strBuild.AppendLine("</td>")
                        strBuild.AppendLine("</tr>")

                        strBuild.AppendLine("<tr>")
                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("Conductivity</td>")
                        strBuild.AppendLine("<td>")
                        ' Conductivity, dialysate K+ and edema default to "0" instead of "--" when
                        ' null. Any stored value, zero included, is printed as-is after HTML
                        ' encoding.
                        strBuild.AppendLine("" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(.Rows(0)("DPN_CONDUCTIVITY")) = False, .Rows(0)("DPN_CONDUCTIVITY"), "0"))))
                        strBuild.AppendLine("</td>")
                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("Dialysate K+</td>")
                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(.Rows(0)("DPC_DIALYSATEKPLUS")) = False, .Rows(0)("DPC_DIALYSATEKPLUS"), "0"))))
                        strBuild.AppendLine("</td>")
                        strBuild.AppendLine("</tr>")
                        strBuild.AppendLine("<tr>")
                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("Edema</td>")
                        strBuild.AppendLine("<td>")
                        strBuild.AppendLine("" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(.Rows(0)("DPC_EDEMA")) = False, .Rows(0)("DPC_EDEMA"), "0"))))
                        strBuild.AppendLine("</td>")
                        strBuild.AppendLine("</tr>")
                    End If
                    strBuild.AppendLine("</table>")

                    ' The plan table is committed. Unlike the first two sections, it has no outer
                    ' wrapper table.
                    _FileData = _FileData.Replace("[Plan]", strBuild.ToString())

                    strBuild.Clear()

                    strBuild.AppendLine("<h2 class='PrintSubTitle'>Anticoagulation</h2>")
                    strBuild.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                    ' The first row fixes the column widths: three label/value pairs at 10%, 10%,
                    ' 10%, 50%, 10% and 10%. The rows below set no widths and follow these
                    ' columns.
                    strBuild.AppendLine("<tr>")
                    'col 1
                    strBuild.AppendLine("<td style='width:10%'>")
                    strBuild.AppendLine("Bolus</td>")
                    strBuild.AppendLine("<td style='width:10%'>")
                    ' Bolus, LMWH, infusion and UF profile use the numeric rule with no unit
                    ' suffix, so 0 or null prints a bare "--".
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_BOLUS")) = False AndAlso .Rows(0)("DPN_BOLUS") > 0, .Rows(0)("DPN_BOLUS"), "--") & "")
                    strBuild.AppendLine("</td>")
                    'Col 2
                    strBuild.AppendLine("<td style='width:10%'>")
                    strBuild.AppendLine("LMWH</td>")
                    strBuild.AppendLine("<td style='width:50%'>")
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_LMWH")) = False AndAlso .Rows(0)("DPN_LMWH") > 0, .Rows(0)("DPN_LMWH"), "--") & "")
                    strBuild.AppendLine("</td>")

                    strBuild.AppendLine("<td style='width:10%'>")
                    strBuild.AppendLine("UF Goal</td>")
                    strBuild.AppendLine("<td style='width:10%'>")
                    ' UF goal is treated as text: any non-null value, zero included, is
                    ' HTML-encoded and printed, and only null gives "--".
                    strBuild.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(.Rows(0)("DPN_UFGOAL")) = False, .Rows(0)("DPN_UFGOAL"), "--"))) & "")
                    strBuild.AppendLine("</td>")

                    strBuild.AppendLine("</tr>")

                    'Row 2
                    strBuild.AppendLine("<tr>")
                    ' Col 1

                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Infusion</td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_INFUSION")) = False AndAlso .Rows(0)("DPN_INFUSION") > 0, .Rows(0)("DPN_INFUSION"), "--") & "")
                    strBuild.AppendLine("</td>")


                    strBuild.AppendLine("<td>")
                    ' Only the exact value "Y" checks the heparin-free box; null or any other
                    ' value leaves it unchecked. Unlike the checklist boxes, this box is always
                    ' rendered.
                    If IsDBNull(.Rows(0)("DPN_HEPARINFREE")) = False AndAlso .Rows(0)("DPN_HEPARINFREE") = "Y" Then
                        strBuild.AppendLine("<input type='checkbox' id='chkHeprinfree' checked/>")
                    Else
                        strBuild.AppendLine("<input type='checkbox' id='chkHeprinfree' />")
                    End If
                    strBuild.AppendLine("Heparin free</td>")
                    strBuild.AppendLine("<td>")
                    ' The reason is shown whatever the checkbox state, and a null reason prints
                    ' "--".
                    strBuild.AppendLine("<span style='width:25px;' >" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(IsDBNull(.Rows(0)("DPC_HEPARINFREEREASON")) = False, .Rows(0)("DPC_HEPARINFREEREASON"), "--"))) & "</span>")
                    strBuild.AppendLine("</td>")

                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("UF Profile</td>")
                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("" & "" & IIf(IsDBNull(.Rows(0)("DPN_UFPROFILE")) = False AndAlso .Rows(0)("DPN_UFPROFILE") > 0, .Rows(0)("DPN_UFPROFILE"), "--") & "")
                    strBuild.AppendLine("</td>")

                    strBuild.AppendLine("</tr>")



                    'Row 3
                    strBuild.AppendLine("<tr>")

                    strBuild.AppendLine("<td>")
                    strBuild.AppendLine("Heparin Type</td>")

                    strBuild.AppendLine("<td>")
                    Dim _dtHeparinTypes As DataTable
                    ' Heparin type descriptions are fetched as a lookup table and matched in
                    ' memory against the plan's HTC_CODE.
                    _dtHeparinTypes = _dialysisBll.GetHeparinTypes()
                    Dim _heparinType As String = ""
                    If IsDBNull(.Rows(0)("HTC_CODE")) = False Then
                        ' Select(...)(0) takes the first match directly, so a code with no
                        ' matching row throws on the index. The catch below then logs the error,
                        ' and [AntiCoagulation] stays in the template because the replacement
                        ' further down is never reached.
                        _heparinType = _dtHeparinTypes.Select("[HTC_CODE]='" & .Rows(0)("HTC_CODE") & "'")(0)("HTC_DECRIPTION")
                    End If

                    ' _heparinType starts as an empty string, so a plan with no heparin type
                    ' code prints a blank cell.
                    strBuild.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsNothing(_heparinType), _heparinType, "--"))))
                    strBuild.AppendLine("</td>")

                    strBuild.AppendLine("</tr>")

                    strBuild.AppendLine("</table>")
                    ' This is the last of the four replacements; once it runs, every placeholder
                    ' this method fills has been filled.
                    _FileData = _FileData.Replace("[AntiCoagulation]", strBuild.ToString())

                    strBuild.Clear()

                End With
                strBuild.Clear()
            Else
                ' With no plan row, the four placeholders are replaced with empty strings, so the
                ' page shows no headings or tables for these sections and no raw bracket tokens.
                _FileData = _FileData.Replace("[Objective]", "")
                _FileData = _FileData.Replace("[AccessStatus]", "")
                _FileData = _FileData.Replace("[Plan]", "")
                _FileData = _FileData.Replace("[AntiCoagulation]", "")
            End If

        Catch ex As Exception
            ' Failures are logged with the method name, the exception message and the request's
            ' raw URL, then swallowed. The caller continues with a template that keeps every
            ' replacement made before the exception.
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
