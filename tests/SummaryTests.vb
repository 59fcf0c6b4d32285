''' <summary>A visit with data in every section of the summary, two or more rows where a section lists rows.</summary>
Public Class FullVisit
    ''' <summary>
    ''' Patient, doctor and visit keys come from Site.NewKey, as in every test below. The query
    ''' string and all SQL parameters in this fixture are built from these three values.
    ''' </summary>
    Public ReadOnly Pt As String = Site.NewKey("P")
    Public ReadOnly Doc As String = Site.NewKey("D")
    Public ReadOnly VisitNo As String = Site.NewKey("V")

    ''' <summary>
    ''' Has no leading '?'; callers put it after Site.PageUrl and '?'. The three keys together pick
    ''' one visit and the doctor shown on it.
    ''' </summary>
    Public ReadOnly Property Query As String
        Get
            Return "Page=DL_SUMMARY&Pt_No=" & Pt & "&VisitNo=" & VisitNo & "&DoCode=" & Doc
        End Get
    End Property

    ''' <summary>
    ''' Runs in a fixed order: lookup rows, then the prescription, then the visit that stores the
    ''' prescription serial, then the per-visit tables. Those last tables find their dv_slno through
    ''' the visit number, so they need the visit to exist first.
    ''' </summary>
    Public Sub New()
        AddPatient(Pt, Doc)
        ' ON CONFLICT DO NOTHING keeps these shared lookup rows from failing when another run
        ' already inserted the same codes. Later rows point at these codes: DM and HTN for
        ' comorbidities, S1 and S2 for staff, UFH for heparin, AVF for access, and the O and A
        ' question codes for the checklist.
        Exec("INSERT INTO comorbidity VALUES ('DM', 'Diabetes'), ('HTN', 'Hypertension') ON CONFLICT DO NOTHING; " &
             "INSERT INTO dialysis_staff VALUES ('S1', 'Nurse Mary'), ('S2', 'Tech John') ON CONFLICT DO NOTHING; " &
             "INSERT INTO heparin_type VALUES ('UFH', 'Unfractionated heparin') ON CONFLICT DO NOTHING; " &
             "INSERT INTO access_type VALUES ('AVF', 'Arteriovenous fistula') ON CONFLICT DO NOTHING; " &
             "INSERT INTO hd_question VALUES ('O1', 'O001', 'Oedema checked'), ('O2', 'O001', 'Weight taken'), ('O3', 'O001', 'Consent signed'), " &
             "('A1', 'A001', 'Site clean'), ('A2', 'A001', 'Thrill present') ON CONFLICT DO NOTHING")
        ' RETURNING dp_slno hands back the generated prescription serial, which is passed into the
        ' visit's own columns. The four infection flags cover four cases: HBV 'Y' with a date, HCV
        ' 'N' with a date, HIV 'N' with no date, and HBsAb 'Y' with no date.
        Dim dp As Integer = CInt(Exec("INSERT INTO dialysis_prescription (pt_no, dpd_startdate, dfc_desc, dpn_dryweight, dtc_desc, dpn_duration, " &
            "dpn_outsidehdcount, prc_heparenmodel, acc_desc, acc_type, prn_dosage, prn_infuicion, prn_pumpspeed, prn_dialysate, dpc_hbv, dpd_hbv_date, " &
            "dpc_hcv, dpd_hcv_date, dpc_hiv, dpd_hiv_date, dpc_hbsab, dpd_hbsab_date, dpc_antihbsabresult, dvc_patientstatus, prc_remark) VALUES " &
            "(@pt, '2026-01-05', 'Thrice weekly', 62.5, 'High flux', 4, 2, 'Y', 'Heparin', 'Systemic', 5000, 1000, 300, 500, 'Y', '2026-03-01', " &
            "'N', '2026-03-02', 'N', NULL, 'Y', NULL, '120 mIU/mL', 'C', 'Stable') RETURNING dp_slno", "pt", Pt))
        ' The column string and the value string both begin with a comma and must list one value
        ' per column, in the same order. The visit fills its own last-dialysis columns, so the
        ' summary shows them instead of falling back to an earlier session. Its start and end
        ' staff codes resolve to the seeded staff names.
        AddVisit(Pt, VisitNo, New Date(2026, 11, 20),
                 ", dp_slno, eq_name, dbc_desc, dtc_desc, dvn_pdreuseno, dvc_subjective, dvn_ldprewgt, dvn_ldpostwgt, dvc_ldmachine, dvn_ldbloodtubings, " &
                 "dvc_lddialyzerbrand, dvn_ldfbv, dvn_preldsbp, dvn_prelddbp, dvc_lddialysertype, dvn_ldsbp, dvn_lddbp, dvn_ldreuseno, dvd_lddate, " &
                 "dvd_starttime, dvc_startstaffcode, dvd_endtime, dvc_endstaffcode",
                 ", " & dp & ", 'HD-07', 'Fresenius', 'Low flux', 4, 'Feels tired', 71.5, 69, 'HD-05', 2, 'Nipro', 88, 150, 90, 'High flux', 130, 80, 5, " &
                 "'2026-11-17', '2026-11-20 08:30', 'S1', '2026-11-20 12:30', 'S2'")
        ' Every per-visit row finds dv_slno by visit number, so this batch must run after
        ' AddVisit. The data covers the summary's branches: one ticked and one unticked
        ' comorbidity, a principal and a secondary diagnosis, a medication given with a time and
        ' one not given, and a flowsheet row with empty fields. It also adds two dialyser uses,
        ' the final status code 'CGH' (expected as "Can go home"), and three bookings, of which
        ' the first one on a later day is expected as the next date.
        Exec("INSERT INTO patient_comorbidity VALUES (@pt, 'DM', 'Y'), (@pt, 'HTN', 'N'); " &
             "INSERT INTO diagnosis VALUES (@pt, 'N18.6', 'End stage renal disease', '1', '2'), (@pt, 'I10', 'Essential hypertension', '2', '1'); " &
             "INSERT INTO immunization VALUES (@pt, 'Hepatitis B dose 1', '2026-02-01', 'TNURSE', '2026-03-01', 'Left arm'), " &
             "(@pt, 'Hepatitis B dose 2', '2026-03-01', 'TNURSE', '2026-04-01', NULL); " &
             "INSERT INTO dialysis_plan (dv_slno, dpc_outsidevaccination, dpn_obprewgt, dpn_obwgtgain, dpn_obsbp, dpn_obdbp, dpn_obdppulse, dpn_obtemp, " &
             "dpn_obresp, dpc_acc_type, dpc_acc_site, dpn_needlesice_a, dpn_needlesice_v, hdc_avcannulatedby, hdc_catheterpreparedby, hdc_primingdoneby, " &
             "dpc_bathcond, dpn_bloodflowrate, dpn_duration, dpn_dialysateflowrate, dpn_conductivity, dpc_dialysatekplus, dpc_edema, dpn_bolus, dpn_lmwh, " &
             "dpn_ufgoal, dpn_infusion, dpn_heparinfree, dpc_heparinfreereason, dpn_ufprofile, htc_code) " &
             "SELECT dv_slno, 'Influenza 2025', 72.4, 2.1, 150, 92, 78, 98.6, 18, 'AVF', 'Left forearm', 16, 17, 'S1', 'S2', 'S2', 'B', 300, 4, 500, " &
             "14, '2.0', 'Mild', 2000, 0, 2.5, 1000, 'N', 'None', 1, 'UFH' FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO hd_checklist SELECT dv_slno, q, s FROM dialysis_visit, (VALUES ('O1', true), ('O2', false), ('A1', true), ('A2', true)) c(q, s) WHERE visitno = @v; " &
             "INSERT INTO dialysis_medication SELECT dv_slno, 'TNURSE', 'Erythropoietin 4000 IU', 'IV', 'Y', '2026-11-20 10:00' FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO dialysis_medication SELECT dv_slno, NULL, 'Iron sucrose', NULL, 'N', NULL FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO hd_flowsheet SELECT dv_slno, '2026-11-20 09:00', 140, 85, 80, 300, 150, 120, 36.8, 'None', 'Saline', 'IV', 600, 'Stable', 'TNURSE' FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO hd_flowsheet SELECT dv_slno, '2026-11-20 10:00', 132, 82, 76, 300, 155, 118, 36.9, 'Cramps', NULL, NULL, 650, NULL, 'TNURSE' FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO hd_post_assessment (dv_slno, do_code, hpn_ldprewgt, hpn_ldpostwgt, hpn_temprature, hpn_pulse, hpn_ldsbp, hpn_lddbp, hpn_sisbp, hpn_sidbp, " &
             "hpn_stsbp, hpn_stdbp, hpn_respiration, hpc_nursingnotes, hpc_transfusiondetails, hpn_heparinqty, hpc_urineoutputdetails, hpc_finalstatus) " &
             "SELECT dv_slno, @doc, 70.2, 2.2, 98.4, 74, 128, 78, 126, 80, 124, 82, 16, 'Tolerated well', 'None', 3000, '200 ml', 'CGH' FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO dialyser_usage SELECT dv_slno, 'Fresenius', 'Low flux', 'DZ-1', 90, 95, 2, 'TNURSE', '2026-11-20 08:00' FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO dialyser_usage SELECT dv_slno, 'Fresenius', 'Low flux', 'DZ-2', 85, 92, 2, 'TNURSE', '2026-11-20 08:15' FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO dialysis_booking VALUES (@pt, NULL, 'HD-07', '2026-11-20 14:00'), (@pt, NULL, 'HD-07', '2026-11-23 08:30'), (@pt, NULL, 'HD-07', '2026-11-25 08:30')",
             "pt", Pt, "v", VisitNo, "doc", Doc)
    End Sub
End Class

''' <summary>
''' xUnit builds one FullVisit for the whole class and passes it to every test. Tests that need
''' other shapes of data create their own patient and visit with fresh keys.
''' </summary>
Public Class SummaryTests
    Implements IClassFixture(Of FullVisit)

    Private ReadOnly visit As FullVisit
    ''' <summary>
    ''' The parameterless Site is the client that receives pages rather than the sign-in redirect.
    ''' </summary>
    Private ReadOnly web As New Site()

    Public Sub New(ByVal visit As FullVisit)
        Me.visit = visit
    End Sub

    ''' <summary>
    ''' Cuts the page from the PrintAreaDiv opening tag up to the first aspNetHidden block after it,
    ''' so asserts see only printable content. If either marker is missing, IndexOf returns -1 and
    ''' Substring throws, which fails the test. Expected fragments below are written with single
    ''' spaces between tags, matching Site.Flat's output.
    ''' </summary>
    Private Shared Function PrintArea(ByVal html As String) As String
        Dim start As Integer = html.IndexOf("<div id=""PrintAreaDiv""")
        Return Site.Flat(html.Substring(start, html.IndexOf("<div class=""aspNetHidden"">", start) - start))
    End Function

    <Fact>
    Public Sub OnScreen_ShowsEverySectionFromTheDatabase()
        Dim area As String = PrintArea(web.GetPage(visit.Query))
        ' All seventeen headings must appear because the fixture gives every section data.
        For Each heading As String In {"Prescription", "Diagnosis", "Comorbidities", "Last Dialysis Info", "Subjective", "Objective", "Access Status",
                                       "Access Plan", "Anticoagulation", "Medication", "Flow Sheet Readings", "Post Assessment", "Final Status",
                                       "Next dialysis date", "Outside Vaccination", "Vaccination", "Dialyser Usage"}
            Assert.Contains("<h2 class='PrintSubTitle'>" & heading & "</h2>", area)
        Next
        ' Bracketed words such as [PostAssessment] are template placeholders; any that remain mean
        ' a section was neither filled nor removed.
        Assert.DoesNotMatch("\[[A-Za-z]+\]", area)
        ' Expected values trace stored data through formatting. For example, weight 72.4 becomes
        ' "72.4 Kg", and 150 over 92 becomes "150 / 92 mmHg". Timestamps print as dd/MM/yyyy hh:mm
        ' tt, while the dialyser time keeps its seconds. Codes resolve to lookup names, the
        ' medication flagged 'N' shows "Not Given", and the ticked comorbidity renders a checked
        ' checkbox.
        For Each text As String In {"City Kidney Hospital", "Asha Menon", "Female", "Dr Ravi Kumar", "Nephrology", "Thrice weekly", "62.5 Kg",
                                    "End stage renal disease", "Essential hypertension", "Principal", "Secondary", "checked='checked' id='chkDiabetes'",
                                    "HD-05", "Feels tired", "72.4 Kg", "150 / 92 mmHg", "<input type='checkbox' checked /> Oedema checked",
                                    "<input type='checkbox' /> Weight taken", "Arteriovenous fistula", "Nurse Mary", "Tech John", "Thrill present",
                                    "HD-07", "Unfractionated heparin", "Erythropoietin 4000 IU", "20/11/2026 10:00 AM", "Not Given",
                                    "Dialysis Start Time - 20/11/2026 08:30 AM", "User - Nurse Mary", "20/11/2026 09:00 AM", "Cramps",
                                    "Dialysis End Time - 20/11/2026 12:30 PM", "User - Tech John", "Tolerated well", "Can go home",
                                    "23/11/2026 08:30 AM", "Influenza 2025", "Hepatitis B dose 2", "DZ-1", "DZ-2", "20/11/2026 08:15:00 AM"}
            Assert.Contains(text, area)
        Next
    End Sub

    <Fact>
    Public Sub TypeSV_WritesTheFilledTemplateAsItIs()
        ' With Type=SV the filled template is written before the normal page, so the response
        ' opens with the report div and the page's DOCTYPE comes after it.
        Dim html As String = web.GetPage(visit.Query & "&Type=SV")
        Assert.StartsWith("<div class=""ReportPage"">", html)
        ' Everything before DOCTYPE is the written template, which carries the SV type in a value
        ' attribute.
        Dim template As String = Site.Flat(html.Substring(0, html.IndexOf("<!DOCTYPE")))
        Assert.Contains("value=""SV""", template)
        Assert.Contains("<h2 class='PrintSubTitle'>Flow Sheet Readings</h2>", template)
        Assert.DoesNotMatch("\[[A-Za-z]+\]", template)
        Assert.DoesNotContain("id=""divTools""", html)
    End Sub

    <Fact>
    Public Sub TypeSP_IsAPdfOfTheSummary()
        ' Type=SP answers with a PDF body instead of HTML, so the raw response is read here rather
        ' than through GetPage.
        Dim response = web.Client.GetAsync(Site.PageUrl & "?" & visit.Query & "&Type=SP").Result
        Assert.Equal("application/pdf", response.Content.Headers.ContentType.MediaType)
        Dim pdf As Byte() = response.Content.ReadAsByteArrayAsync().Result
        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(pdf, 0, 4))
        ' A PDF ends with %%EOF, possibly followed by whitespace; TrimEnd removes that whitespace
        ' before the last five characters are compared.
        Assert.Equal("%%EOF", System.Text.Encoding.ASCII.GetString(pdf).TrimEnd().Substring(System.Text.Encoding.ASCII.GetString(pdf).TrimEnd().Length - 5))
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(file, pdf)
        ' Given "-" as its output, pdftotext writes the extracted text to standard output. That
        ' output is read to the end before WaitForExit, so a full pipe cannot stall the process.
        Dim pdftotext As Process = Process.Start(New ProcessStartInfo("pdftotext", file & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim pdfText As String = Site.Flat(pdftotext.StandardOutput.ReadToEnd())
        pdftotext.WaitForExit()
        Assert.Contains("Asha Menon", pdfText)
        Assert.Contains("Flow Sheet Readings", pdfText)
        Assert.Contains("Can go home", pdfText)
    End Sub

    <Fact>
    Public Sub InfectionMarkers_ShowPositiveOrNegativeByFlagAndTestedDate()
        Dim area As String = PrintArea(web.GetPage(visit.Query))
        ' Matches the fixture's flags: 'Y' with a date shows Positive and the date, 'N' with a
        ' date shows Negative and the date, 'N' without a date shows nothing, and 'Y' without a
        ' date shows Positive with no date part.
        Assert.Contains("HBsAg :</b></label> Positive &nbsp;&nbsp;Tested Date : 01/03/2026 </td>", area)
        Assert.Contains("HCV :</b></label> Negative &nbsp;&nbsp;Tested Date : 02/03/2026 </td>", area)
        Assert.Contains("HIV :</b></label> </td>", area)
        Assert.Contains("HBsAb :</b></label> Positive </td>", area)
    End Sub

    <Fact>
    Public Sub VisitWithoutPlanPrescriptionOrReadings_LeavesNoPlaceholder()
        ' A bare visit with no prescription, plan, readings, post assessment or vaccinations.
        ' Those sections and their placeholders must vanish while patient details still show.
        Dim pt As String = Site.NewKey("P"), doc As String = Site.NewKey("D"), visitNo As String = Site.NewKey("V")
        AddPatient(pt, doc)
        AddVisit(pt, visitNo, New Date(2026, 11, 2))
        Dim area As String = PrintArea(web.GetPage("Page=DL_SUMMARY&Pt_No=" & pt & "&VisitNo=" & visitNo & "&DoCode=" & doc))
        Assert.DoesNotMatch("\[[A-Za-z]+\]", area)
        Assert.Contains("Asha Menon", area)
        For Each heading As String In {"Prescription", "Objective", "Access Status", "Anticoagulation", "Medication", "Flow Sheet Readings",
                                       "Post Assessment", "Vaccination", "Dialyser Usage", "Subjective"}
            Assert.DoesNotContain("<h2 class='PrintSubTitle'>" & heading & "</h2>", area)
        Next
    End Sub

    <Fact>
    Public Sub NullZeroAndNegativeReadings_ShowAsDashes()
        Dim pt As String = Site.NewKey("P"), doc As String = Site.NewKey("D"), visitNo As String = Site.NewKey("V")
        AddPatient(pt, doc)
        ' Pre-weight 0 and a NULL diastolic on the visit itself: the 0 must print as "--" while
        ' systolic 140 still prints.
        AddVisit(pt, visitNo, New Date(2026, 11, 3), ", dvn_ldprewgt, dvn_preldsbp, dvn_prelddbp", ", 0, 140, NULL")
        ' Post assessment mixes 0, NULL and -5 to cover each dash case. The plan has a systolic
        ' with a NULL diastolic, and the flowsheet row has 0, -1 and NULL.
        Exec("INSERT INTO hd_post_assessment (dv_slno, hpn_ldprewgt, hpn_temprature, hpn_pulse, hpn_ldsbp, hpn_lddbp, hpc_finalstatus) " &
             "SELECT dv_slno, 0, NULL, -5, 120, NULL, 'NON' FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO dialysis_plan (dv_slno, dpn_obsbp, dpn_obdbp) SELECT dv_slno, 150, NULL FROM dialysis_visit WHERE visitno = @v; " &
             "INSERT INTO hd_flowsheet (dv_slno, taketime, sbp, dbp, pulse) SELECT dv_slno, '2026-11-03 09:00', 0, -1, NULL FROM dialysis_visit WHERE visitno = @v",
             "v", visitNo)
        Dim area As String = PrintArea(web.GetPage("Page=DL_SUMMARY&Pt_No=" & pt & "&VisitNo=" & visitNo & "&DoCode=" & doc))
        ' Zero weight, a missing diastolic, zero post weight, a missing temperature and a negative
        ' pulse must each show "--".
        Assert.Contains("Pre HD Weight</td> <td> -- Kg", area)
        Assert.Contains("Pre HD BP</td> <td> 140 / -- mmHg", area)
        Assert.Contains("Weight</td> <td> -- Kg </td> <td> Temperature", area)
        Assert.Contains("Temperature</td> <td> -- <sup>o</sup>F", area)
        Assert.Contains("Pulse</td> <td> -- /min", area)
        Assert.Contains("120 SBP -- DBP", area)
        Assert.Contains("<h2 class='PrintSubTitle'>Objective</h2>", area)
        ' The plan row still brings up the Objective and Anticoagulation headings, but its BP cell
        ' stays empty instead of showing "150 / --".
        Assert.Contains("<td> BP</td> <td> </td>", area)
        Assert.Contains("<h2 class='PrintSubTitle'>Anticoagulation</h2>", area)
        ' Flowsheet systolic 0 and diastolic -1 give "-- / --", and the NULL pulse gives "--".
        Assert.Contains("<td> 03/11/2026 09:00 AM </td> <td> -- / -- </td> <td> -- </td>", area)
    End Sub

    <Fact>
    Public Sub LastDialysisInfo_FallsBackToThePreviousSession()
        Dim pt As String = Site.NewKey("P"), doc As String = Site.NewKey("D"), visitNo As String = Site.NewKey("V"), previous As String = Site.NewKey("V")
        AddPatient(pt, doc)
        ' The earlier visit holds machine, dialyzer and reuse details, plus a dialyser_usage row
        ' with FBV 81 and 2 tubings. The target visit two days later has none of these, so every
        ' value and the date must come from the earlier session.
        AddVisit(pt, previous, New Date(2026, 10, 28), ", eq_name, dbc_desc, dtc_desc, dvn_pdreuseno", ", 'HD-PREV', 'Brand-Prev', 'Type-Prev', 3")
        Exec("INSERT INTO dialyser_usage (dv_slno, dun_fbv, dun_bloodtubings, dud_date) SELECT dv_slno, 81, 2, '2026-10-28 08:00' FROM dialysis_visit WHERE visitno = @v",
             "v", previous)
        AddVisit(pt, visitNo, New Date(2026, 10, 30))
        Dim ownFbv As String = Site.NewKey("V")
        ' This visit is dated after the target, so it must not count as the target's previous
        ' session. Its own FBV of 77 must show even though it has no dialyzer brand.
        AddVisit(pt, ownFbv, New Date(2026, 10, 31), ", dvn_ldfbv", ", 77")
        Dim area As String = PrintArea(web.GetPage("Page=DL_SUMMARY&Pt_No=" & pt & "&VisitNo=" & visitNo & "&DoCode=" & doc))
        Assert.Contains("Machine</td> <td> HD-PREV </td>", area)
        Assert.Contains("Blood tubings</td> <td> 2 </td>", area)
        Assert.Contains("Dialyzer</td> <td> Brand-Prev </td>", area)
        Assert.Contains("FBV</td> <td> 81 </td>", area)
        Assert.Contains("Dialyzer Type</td> <td> Type-Prev </td>", area)
        Assert.Contains("Reuse No</td> <td> 3 </td>", area)
        Assert.Contains("Last Dialysis Date</td> <td> 28/10/2026 </td>", area)

        Dim fbvWithoutBrand As String = PrintArea(web.GetPage("Page=DL_SUMMARY&Pt_No=" & pt & "&VisitNo=" & ownFbv & "&DoCode=" & doc))
        Assert.Contains("FBV</td> <td> 77 </td>", fbvWithoutBrand)

        ' The fixture visit has its own last-dialysis columns, so no fallback happens: its own
        ' machine and stored last-dialysis date appear.
        Dim own As String = PrintArea(web.GetPage(visit.Query))
        Assert.Contains("Machine</td> <td> HD-05 </td>", own)
        Assert.Contains("Last Dialysis Date</td> <td> 17/11/2026 </td>", own)
    End Sub

    <Fact>
    Public Sub FinalStatus_ShowsTheCodesTextAndNothingForAnUnknownOrMissingCode()
        Dim pt As String = Site.NewKey("P"), doc As String = Site.NewKey("D")
        AddPatient(pt, doc)
        Dim shown As New List(Of String)
        ' Covers a known code, an unknown code and NULL. Only the known code renders text, and
        ' none of the three may leave the [PostAssessment] placeholder.
        For Each code As String In {"REO", "XYZ", Nothing}
            Dim visitNo As String = Site.NewKey("V")
            AddVisit(pt, visitNo, New Date(2026, 11, 4))
            Exec("INSERT INTO hd_post_assessment (dv_slno, hpc_finalstatus) SELECT dv_slno, @c FROM dialysis_visit WHERE visitno = @v", "v", visitNo, "c", code)
            Dim area As String = PrintArea(web.GetPage("Page=DL_SUMMARY&Pt_No=" & pt & "&VisitNo=" & visitNo & "&DoCode=" & doc))
            Assert.DoesNotContain("[PostAssessment]", area)
            ' Lazily captures the first cell after the Final Status heading and trims it, so an
            ' empty cell compares as "".
            shown.Add(Regex.Match(area, "Final Status</h2> </td> </tr> <tr> <td>(.*?)</td>").Groups(1).Value.Trim())
        Next
        Assert.Equal({"Refer to emergency for observetion", "", ""}, shown.ToArray())
    End Sub
End Class
