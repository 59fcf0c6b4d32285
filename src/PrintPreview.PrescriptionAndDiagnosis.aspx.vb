' Fills the [HDPrescription] and [Diagnosis] markers of an HTML print template with tables built
' from dialysis and diagnosis data. The template text arrives ByRef and is changed in place, so
' the caller sees each marker replacement as soon as it is made. The visit number and patient
' number come from the current request. The prescription table uses only the first visit row and
' the first prescription row. The diagnosis table lists every diagnosis row returned for the
' patient. Exceptions are logged and swallowed, so any marker not yet reached stays in the text
' unchanged.
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.IO
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Text
Imports System.Text.RegularExpressions
Imports PdfGenerator
Imports System.Web

Partial Class EMR_PrintPreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds both sections into one reused StringBuilder, replacing [HDPrescription] first and
    ''' [Diagnosis] second. Each section either inserts a table or replaces its marker with an empty
    ''' string, so a marker is left behind only when an exception stops the method.
    ''' </summary>
    Private Sub HdSummaryPrescription(ByRef _FileData As String)
        ' Starts as an empty table, so when no visit row is found the Rows.Count test below sees
        ' zero and the prescription marker is blanked.
        Dim obj As New DataTable
        Dim objBll As New Cylaza.Sysatro.CAS.Domain.DialysisBLL
        Dim strBuildTable As New StringBuilder
        Dim GenFun As New GenFunction
        Try
            Dim strBloodGroup As String = ""
            Dim objd As New DataTable
            ' The empty second argument is passed as-is. Only row 0 of the result is read
            ' afterwards, both for the blood group and for the DP_SLNO key.
            objd = objBll.GetDialysisVisits(Request("VisitNo"), "")
            If objd.Rows.Count > 0 Then
                ' A null blood group becomes an empty string, so the Trim and HtmlEncode on the
                ' Blood Group row further down always receive a string.
                strBloodGroup = IIf(IsDBNull(objd.Rows(0).Item("bgc_alias")), "", objd.Rows(0).Item("bgc_alias"))
                ' Prescriptions are fetched only when a visit exists, keyed by the patient number
                ' and the first visit's DP_SLNO.
                obj = objBll.GetPrescriptions(0, Request("Pt_No"), objd.Rows(0).Item("DP_SLNO"))
            End If
            ' Only row 0 of the prescription result is rendered; any further rows are ignored.
            If obj.Rows.Count > 0 Then
                ' Clearing here ensures the buffer holds only this section's markup before it
                ' replaces the marker.
                strBuildTable.Clear()
                strBuildTable.AppendLine("<h2 class='PrintSubTitle'>Prescription</h2>")
                strBuildTable.AppendLine("<table style='width: 100%;' class='CommonTable'>")
                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Dialysis start date" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' The start date is formatted as day/month/year through GenFunction.GetDateString;
                ' a null date shows "--".
                strBuildTable.AppendLine("" & "" & IIf(Not IsDBNull(obj.Rows(0).Item("DPD_STARTDATE")), GenFun.GetDateString(obj.Rows(0).Item("DPD_STARTDATE"), "dd/MM/yyyy"), "--") & "" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Frequency" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' Free-text descriptions are HTML-encoded before insertion, so characters such as
                ' < or & in the stored value render as text instead of markup.
                strBuildTable.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(obj.Rows(0).Item("DFC_DESC")), (obj.Rows(0).Item("DFC_DESC")), "--"))) & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")
                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Dry weight" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' The unit is appended outside the IIf, so a null dry weight prints "--  Kg" and a
                ' value of 70 prints "70  Kg".
                strBuildTable.AppendLine("" & "" & IIf(Not IsDBNull(obj.Rows(0).Item("DPN_DRYWEIGHT")), (obj.Rows(0).Item("DPN_DRYWEIGHT")), "--") & "  Kg" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Dialyzer" & "</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(obj.Rows(0).Item("DTC_DESC")), (obj.Rows(0).Item("DTC_DESC")), "--"))) & "" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")
                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Duration" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' As with dry weight, the unit is always appended, so a null duration shows "--
                ' hrs".
                strBuildTable.AppendLine("" & "" & IIf(Not IsDBNull(obj.Rows(0).Item("DPN_DURATION")), (obj.Rows(0).Item("DPN_DURATION")), "--") & " hrs")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                ' The checkbox is ticked only for an exact "Y". Null or any other value gives an
                ' unticked box.
                If Not IsDBNull(obj.Rows(0).Item("PRC_HEPARENMODEL")) AndAlso obj.Rows(0).Item("PRC_HEPARENMODEL") = "Y" Then
                    strBuildTable.AppendLine(" <input  style='margin-right: 11px;' type='checkbox' checked='checked'  id='chkHeparinYN' />")
                Else
                    strBuildTable.AppendLine(" <input  style='margin-right: 11px;' type='checkbox'  id='chkHeparinYN' />")
                End If
                strBuildTable.AppendLine("Heparin model")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")

                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Anticoagulation" & "</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(obj.Rows(0).Item("ACC_DESC")), (obj.Rows(0).Item("ACC_DESC")), "--"))) & "" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Anticoagulation type" & "</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(obj.Rows(0).Item("ACC_TYPE")), (obj.Rows(0).Item("ACC_TYPE")), "--"))) & "" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")

                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Dosage" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' A dosage is shown only when it is non-null and greater than zero. For example, 0
                ' or a null both print "--", while 2.5 prints "2.5".
                strBuildTable.AppendLine("" & "" & IIf(Not IsDBNull(obj.Rows(0).Item("PRN_DOSAGE")) AndAlso obj.Rows(0).Item("PRN_DOSAGE") > 0, (obj.Rows(0).Item("PRN_DOSAGE")), "--") & "" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Infusion" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' Infusion follows the same rule as dosage: zero, negative or null values collapse
                ' to "--".
                strBuildTable.AppendLine("" & "" & IIf(Not IsDBNull(obj.Rows(0).Item("PRN_INFUICION")) AndAlso obj.Rows(0).Item("PRN_INFUICION") > 0, (obj.Rows(0).Item("PRN_INFUICION")), "--") & "" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")

                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Blood flow rate" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' Here the "ml/min" unit sits inside the true branch, unlike dry weight and
                ' duration. A speed of 250 prints "250ml/min", and a zero or null prints just "--"
                ' with no unit.
                strBuildTable.AppendLine("" & "" & IIf(Not IsDBNull(obj.Rows(0).Item("PRN_PUMPSPEED")) AndAlso obj.Rows(0).Item("PRN_PUMPSPEED") > 0, (obj.Rows(0).Item("PRN_PUMPSPEED") & "ml/min"), "--") & "" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Dialysate flow rate" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' Dialysate flow uses the same greater-than-zero rule and in-branch unit as blood
                ' flow rate.
                strBuildTable.AppendLine("" & "" & IIf(Not IsDBNull(obj.Rows(0).Item("PRN_DIALYSATE")) AndAlso obj.Rows(0).Item("PRN_DIALYSATE") > 0, (obj.Rows(0).Item("PRN_DIALYSATE") & "ml/min"), "--") & "" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")

                ' The serology rows below all follow one three-way pattern. A flag of "Y" prints
                ' Positive, plus the tested date when one is stored. Any other flag prints
                ' Negative, but only when a non-blank tested date exists. Otherwise nothing
                ' follows the label.
                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("<label for='chkHIBVYN'><b>HBsAg :</b></label>")
                ' For example, DPC_HBV = "N" with DPD_HBV_DATE null prints only "HBsAg :". The
                ' same "N" with a stored date prints "HBsAg : Negative" followed by that date.
                If Not IsDBNull(obj.Rows(0).Item("DPC_HBV")) AndAlso obj.Rows(0).Item("DPC_HBV") = "Y" Then
                    strBuildTable.AppendLine(" Positive")
                    If Not IsDBNull(obj.Rows(0).Item("DPD_HBV_DATE")) Then
                        ' The date is converted to text and trimmed, so a value that is non-null
                        ' but blank is treated the same as a missing date.
                        If obj.Rows(0).Item("DPD_HBV_DATE").ToString().Trim().Length > 0 Then
                            strBuildTable.AppendLine("&nbsp;&nbsp;" & "Tested Date : " & GenFun.GetDateString(obj.Rows(0).Item("DPD_HBV_DATE"), "dd/MM/yyyy"))
                        Else
                            strBuildTable.AppendLine("")
                        End If
                    Else
                        strBuildTable.AppendLine("")
                    End If
                ElseIf Not IsDBNull(obj.Rows(0).Item("DPD_HBV_DATE")) Then
                    If obj.Rows(0).Item("DPD_HBV_DATE").ToString().Trim().Length > 0 Then
                        strBuildTable.AppendLine(" Negative")
                        strBuildTable.AppendLine("&nbsp;&nbsp;" & "Tested Date : " & GenFun.GetDateString(obj.Rows(0).Item("DPD_HBV_DATE"), "dd/MM/yyyy"))
                    Else
                        strBuildTable.AppendLine("")
                    End If
                Else
                    strBuildTable.AppendLine("")
                End If
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")

                ' HCV uses the same Positive, Negative or empty logic as HBsAg, reading DPC_HCV
                ' and DPD_HCV_DATE.
                strBuildTable.AppendLine("<label for='chkHCVYN'><b>HCV :</b></label>")
                If Not IsDBNull(obj.Rows(0).Item("DPC_HCV")) AndAlso obj.Rows(0).Item("DPC_HCV") = "Y" Then
                    strBuildTable.AppendLine(" Positive")

                    If Not IsDBNull(obj.Rows(0).Item("DPD_HCV_DATE")) Then
                        If obj.Rows(0).Item("DPD_HCV_DATE").ToString().Trim().Length > 0 Then
                            strBuildTable.AppendLine("&nbsp;&nbsp;" & "Tested Date : " & GenFun.GetDateString(obj.Rows(0).Item("DPD_HCV_DATE"), "dd/MM/yyyy"))
                        Else
                            strBuildTable.AppendLine("")
                        End If
                    Else
                        strBuildTable.AppendLine("")
                    End If
                ElseIf Not IsDBNull(obj.Rows(0).Item("DPD_HCV_DATE")) Then
                    If obj.Rows(0).Item("DPD_HCV_DATE").ToString().Trim().Length > 0 Then
                        strBuildTable.AppendLine(" Negative")

                        strBuildTable.AppendLine("&nbsp;&nbsp;" & "Tested Date : " & GenFun.GetDateString(obj.Rows(0).Item("DPD_HCV_DATE"), "dd/MM/yyyy"))
                    Else
                        strBuildTable.AppendLine("")
                    End If
                Else
                    strBuildTable.AppendLine("")
                End If
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td colspan='2'>")
                strBuildTable.AppendLine("<label for='chkHIVYN'><b>HIV :</b></label>")
                ' HIV follows the same pattern. Its cell spans two columns, which keeps this row's
                ' cell count in line with the other rows.
                If Not IsDBNull(obj.Rows(0).Item("DPC_HIV")) AndAlso obj.Rows(0).Item("DPC_HIV") = "Y" Then
                    strBuildTable.AppendLine(" Positive")
                    If Not IsDBNull(obj.Rows(0).Item("DPD_HIV_DATE")) Then
                        If obj.Rows(0).Item("DPD_HIV_DATE").ToString().Trim().Length > 0 Then
                            strBuildTable.AppendLine("&nbsp;&nbsp;" & "Tested Date : " & GenFun.GetDateString(obj.Rows(0).Item("DPD_HIV_DATE"), "dd/MM/yyyy"))
                        Else
                            strBuildTable.AppendLine("")
                        End If
                    Else
                        strBuildTable.AppendLine("")
                    End If
                ElseIf Not IsDBNull(obj.Rows(0).Item("DPD_HIV_DATE")) Then
                    If obj.Rows(0).Item("DPD_HIV_DATE").ToString().Trim().Length > 0 Then
                        strBuildTable.AppendLine(" Negative")
                        strBuildTable.AppendLine("&nbsp;&nbsp;" & "Tested Date : " & GenFun.GetDateString(obj.Rows(0).Item("DPD_HIV_DATE"), "dd/MM/yyyy"))
                    Else
                        strBuildTable.AppendLine("")
                    End If
                Else
                    strBuildTable.AppendLine("")
                End If
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")
                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("<label for='chkHBsAbYN'><b>HBsAb :</b></label>")
                ' HBsAb repeats the same pattern with DPC_HBSAB and DPD_HBSAB_DATE.
                If Not IsDBNull(obj.Rows(0).Item("DPC_HBSAB")) AndAlso obj.Rows(0).Item("DPC_HBSAB") = "Y" Then
                    strBuildTable.AppendLine(" Positive")
                    If Not IsDBNull(obj.Rows(0).Item("DPD_HBSAB_DATE")) Then
                        If obj.Rows(0).Item("DPD_HBSAB_DATE").ToString().Trim().Length > 0 Then
                            strBuildTable.AppendLine("&nbsp;&nbsp;" & "Tested Date : " & GenFun.GetDateString(obj.Rows(0).Item("DPD_HBSAB_DATE"), "dd/MM/yyyy"))
                        Else
                            strBuildTable.AppendLine("")
                        End If
                    Else
                        strBuildTable.AppendLine("")
                    End If
                ElseIf Not IsDBNull(obj.Rows(0).Item("DPD_HBSAB_DATE")) Then
                    If obj.Rows(0).Item("DPD_HBSAB_DATE").ToString().Trim().Length > 0 Then
                        strBuildTable.AppendLine(" Negative")
                        strBuildTable.AppendLine("&nbsp;&nbsp;" & "Tested Date : " & GenFun.GetDateString(obj.Rows(0).Item("DPD_HBSAB_DATE"), "dd/MM/yyyy"))
                    Else
                        strBuildTable.AppendLine("")
                    End If
                Else
                    strBuildTable.AppendLine("")
                End If

                strBuildTable.AppendLine("</td>")

                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("<label ><b>Anti HBsAb Result : </b></label>")
                ' The anti-HBsAb result is shown as stored text, HTML-encoded, or "--" when null.
                ' There is no Y/N interpretation here.
                If IsDBNull(obj.Rows(0).Item("DPC_ANTIHBSABRESULT")) Then
                    strBuildTable.AppendLine("--")
                Else
                    strBuildTable.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(obj.Rows(0).Item("DPC_ANTIHBSABRESULT"))) & "")
                End If
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td colspan='3'>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")

                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Patient status" & "</td>")
                strBuildTable.AppendLine("<td>")

                ' Only the codes N, A and C map to a label. A null or any other code leaves the
                ' cell empty rather than showing "--".
                If Not IsDBNull(obj.Rows(0).Item("DVC_PATIENTSTATUS")) Then

                    Select Case obj.Rows(0).Item("DVC_PATIENTSTATUS")
                        Case "N"
                            strBuildTable.AppendLine("Normal")
                        Case "A"
                            strBuildTable.AppendLine("Acute")
                        Case "C"
                            strBuildTable.AppendLine("Chronic")
                    End Select
                End If
                strBuildTable.AppendLine("")
                strBuildTable.AppendLine("</td>")

                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Remarks" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' Remarks are HTML-encoded like the other free-text fields, with "--" for null.
                strBuildTable.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(obj.Rows(0).Item("PRC_REMARK")), (obj.Rows(0).Item("PRC_REMARK")), "--"))) & "" & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")


                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Blood Group" & "</td>")
                strBuildTable.AppendLine("<td>")
                ' The blood group comes from the visit row read at the start, not from the
                ' prescription row. An empty value leaves the cell blank.
                strBuildTable.Append("" & HttpUtility.HtmlEncode(strBloodGroup.Trim) & "")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("</td>")
                strBuildTable.AppendLine("</tr>")

                strBuildTable.AppendLine("</table>")
                ' String.Replace substitutes every occurrence of the marker, so a template that
                ' repeats [HDPrescription] gets the table at each spot.
                _FileData = _FileData.Replace("[HDPrescription]", strBuildTable.ToString())
                strBuildTable.Clear()
            Else
                ' Blanking the marker when there is no prescription keeps the literal placeholder
                ' text off the printed page.
                _FileData = _FileData.Replace("[HDPrescription]", "")
            End If

            ' The diagnosis section runs whether or not a prescription was found. It depends only
            ' on the patient number.
            Dim objDXN As New Cylaza.Sysatro.CAS.Domain.DiagnosisBLL
            Dim objDXN_List As New DataTable
            ' The zero and empty-string arguments are passed through as given. Every returned row
            ' becomes one table row.
            objDXN_List = objDXN.LoadDiagnosis(Request("pt_no"), 0, "", "")
            If objDXN_List.Rows.Count > 0 Then
                strBuildTable.Clear()
                strBuildTable.AppendLine("<h2 class='PrintSubTitle'>Diagnosis</h2>")
                strBuildTable.AppendLine("<table style='width: 100%;border-spacing:initial' class='CommonTable'>")
                strBuildTable.AppendLine("<tr>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Sl#" & "</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Diagnosis Name" & "</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("ICD" & "</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Level" & "</td>")
                strBuildTable.AppendLine("<td>")
                strBuildTable.AppendLine("Type" & "</td>")
                strBuildTable.AppendLine("</tr>")
                ' The serial number is kept separately from the row index and so runs from 1.
                ' Three diagnosis rows are numbered 1, 2 and 3.
                Dim inx As Integer = 0
                For i As Integer = 0 To objDXN_List.Rows.Count - 1
                    inx = inx + 1
                    strBuildTable.AppendLine("<tr>")
                    strBuildTable.AppendLine("<td>")
                    strBuildTable.AppendLine("" & "" & inx & "" & "")
                    strBuildTable.AppendLine("</td>")
                    strBuildTable.AppendLine("<td style='white-space:normal'>")
                    ' The description cell allows wrapping (white-space:normal), so long diagnosis
                    ' names break across lines instead of widening the table.
                    strBuildTable.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(objDXN_List.Rows(i).Item("ICD_DESC")), (objDXN_List.Rows(i).Item("ICD_DESC")), "--"))) & "" & "")
                    strBuildTable.AppendLine("</td>")
                    strBuildTable.AppendLine("<td>")
                    strBuildTable.AppendLine("" & "" & HttpUtility.HtmlEncode(Convert.ToString(IIf(Not IsDBNull(objDXN_List.Rows(i).Item("ICD_CODE")), (objDXN_List.Rows(i).Item("ICD_CODE")), "--"))) & "" & "")
                    strBuildTable.AppendLine("</td>")
                    strBuildTable.AppendLine("<td>")
                    ' Level "1" maps to Principal and "2" to Secondary. Null or any other value
                    ' prints "--".
                    If (Not IsDBNull(objDXN_List.Rows(i).Item("ICD_LEVEL"))) AndAlso (objDXN_List.Rows(i).Item("ICD_LEVEL") = "1") Then
                        strBuildTable.AppendLine("Principal")
                    ElseIf (Not IsDBNull(objDXN_List.Rows(i).Item("ICD_LEVEL"))) AndAlso (objDXN_List.Rows(i).Item("ICD_LEVEL") = "2") Then
                        strBuildTable.AppendLine("Secondary")
                    Else
                        strBuildTable.AppendLine("--")
                    End If
                    strBuildTable.AppendLine("</td>")
                    strBuildTable.AppendLine("<td>")
                    ' Type "1" maps to Provisional and "2" to Final. Null or any other value
                    ' prints "--", using the same pattern as the level column.
                    If (Not IsDBNull(objDXN_List.Rows(i).Item("ICD_TYPE"))) AndAlso (objDXN_List.Rows(i).Item("ICD_TYPE") = "1") Then
                        strBuildTable.AppendLine("Provisional")
                    ElseIf (Not IsDBNull(objDXN_List.Rows(i).Item("ICD_TYPE"))) AndAlso (objDXN_List.Rows(i).Item("ICD_TYPE") = "2") Then
                        strBuildTable.AppendLine("Final")
                    Else
                        strBuildTable.AppendLine("--")
                    End If
                    strBuildTable.AppendLine("</td>")
                    strBuildTable.AppendLine("</tr>")
                Next
                inx = 0
                strBuildTable.AppendLine("</table>")
                ' The buffer is not cleared after this replacement. Nothing uses it afterwards in
                ' this method.
                _FileData = _FileData.Replace("[Diagnosis]", strBuildTable.ToString())
            Else
                ' An empty diagnosis list removes the marker, so the template shows no Diagnosis
                ' heading at all.
                _FileData = _FileData.Replace("[Diagnosis]", "")
                strBuildTable.Clear()
            End If


        Catch ex As Exception
            ' The log entry records the method name, the exception message and the raw request
            ' URL. Because the exception is not rethrown, the caller continues with whatever
            ' replacements were already applied to _FileData.
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


End Class
