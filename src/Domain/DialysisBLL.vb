Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>Reads the dialysis sessions (found by their visit number), their plans, readings and bookings.</summary>
    Public Class DialysisBLL

        ''' <summary>
        ''' Joins the aliased detail table t to its visit so a query can filter by v.visitno; the
        ''' spaces at both ends let it sit between "FROM table t" and the next clause.
        ''' </summary>
        Private Const VisitJoin As String = " JOIN dialysis_visit v ON v.dv_slno = t.dv_slno "

        Public Function GetDialysisVisits(ByVal visitNo As String, ByVal condition As String) As DataTable
            ' The patient join is inner, so a visit whose pt_no has no patient row is not
            ' returned; the prescription join is outer, leaving dpn_outsidehdcount null when there
            ' is no prescription.
            Return Fill("SELECT v.pt_no, v.dv_slno, v.dp_slno, p.bloodgroup AS bgc_alias, v.eq_name, v.dbc_desc, v.dtc_desc, v.dvn_pdreuseno, " &
                        "pr.dpn_outsidehdcount, v.dvc_subjective, v.dvn_ldprewgt, v.dvn_ldpostwgt, v.dvc_ldmachine, v.dvn_ldbloodtubings, " &
                        "v.dvc_lddialyzerbrand, v.dvn_ldfbv, v.dvn_preldsbp, v.dvn_prelddbp, v.dvc_lddialysertype, v.dvn_ldsbp, v.dvn_lddbp, " &
                        "v.dvn_ldreuseno, v.dvd_lddate FROM dialysis_visit v JOIN patient p ON p.pt_no = v.pt_no " &
                        "LEFT JOIN dialysis_prescription pr ON pr.dp_slno = v.dp_slno WHERE v.visitno = @p0", visitNo)
        End Function

        ''' <summary>The patient's session before the given one, with its latest dialyser usage.</summary>
        Public Function GetPreviousDialDetails(ByVal ptNo As String, ByVal dvSlno As Integer) As DataTable
            ' The lateral subquery takes each earlier visit's newest dialyser_usage row, and ON
            ' true keeps a visit with no usage, its u columns null. The date test is strict, so a
            ' visit on the same dvd_date as dvSlno's is skipped, and a dvSlno that matches no
            ' visit makes the subquery null and returns no row.
            Return Fill("SELECT v.eq_name, u.dun_bloodtubings, v.dbc_desc, u.dun_fbv, v.dtc_desc, v.dvn_pdreuseno, v.dvd_date AS dvd_lddate " &
                        "FROM dialysis_visit v LEFT JOIN LATERAL (SELECT dun_bloodtubings, dun_fbv FROM dialyser_usage d " &
                        "WHERE d.dv_slno = v.dv_slno ORDER BY d.dud_date DESC LIMIT 1) u ON true " &
                        "WHERE v.pt_no = @p0 AND v.dvd_date < (SELECT dvd_date FROM dialysis_visit WHERE dv_slno = @p1) " &
                        "ORDER BY v.dvd_date DESC LIMIT 1", ptNo, dvSlno)
        End Function

        Public Function GetPrescriptions(ByVal status As Integer, ByVal ptNo As String, ByVal dpSlno As Object) As DataTable
            ' A Nothing dpSlno is sent as DBNull, and dp_slno = NULL is never true in SQL, so the
            ' table comes back empty.
            Return Fill("SELECT * FROM dialysis_prescription WHERE pt_no = @p0 AND dp_slno = @p1", ptNo, dpSlno)
        End Function

        Public Function GetPatientComorbidities(ByVal ptNo As String) As DataTable
            Return Fill("SELECT cbc_code, pcc_status FROM patient_comorbidity WHERE pt_no = @p0 ORDER BY cbc_code", ptNo)
        End Function

        Public Function GetComorbidities() As DataTable
            Return Fill("SELECT cbc_code, cbc_description FROM comorbidity ORDER BY cbc_code")
        End Function

        Public Function GetDialysisPlan(ByVal visitNo As String) As DataTable
            ' The access type join is outer, so a plan whose dpc_acc_type matches no code still
            ' appears, with acessdesc null.
            Return Fill("SELECT t.*, a.asc_desc AS acessdesc FROM dialysis_plan t" & VisitJoin &
                        "LEFT JOIN access_type a ON a.asc_code = t.dpc_acc_type WHERE v.visitno = @p0", visitNo)
        End Function

        ''' <summary>The group's checklist questions, each with the visit's answer (null when unanswered).</summary>
        Public Function GetHDialysisPlanListDT(ByVal visitNo As String, ByVal group As String) As DataTable
            ' Each question in the group is paired with each visit of that number, and the outer
            ' checklist join leaves statusvalue null when unanswered; with no such visit no
            ' questions return.
            Return Fill("SELECT q.hq_question, c.statusvalue FROM hd_question q JOIN dialysis_visit v ON v.visitno = @p0 " &
                        "LEFT JOIN hd_checklist c ON c.hq_code = q.hq_code AND c.dv_slno = v.dv_slno " &
                        "WHERE q.hq_group = @p1 ORDER BY q.hq_code", visitNo, group)
        End Function

        Public Function GetDialysisStaff(ByVal code As String, ByVal condition As String) As DataTable
            Return Fill("SELECT st_code, stc_desc FROM dialysis_staff ORDER BY st_code")
        End Function

        Public Function GetHeparinTypes() As DataTable
            Return Fill("SELECT htc_code, htc_decription FROM heparin_type ORDER BY htc_code")
        End Function

        Public Function GetAllAccessTypes(ByVal code As String) As DataTable
            ' Only rows whose asc_code equals code exactly come back; a Nothing code matches none.
            Return Fill("SELECT asc_code, asc_desc FROM access_type WHERE asc_code = @p0", code)
        End Function

        Public Function getDialMedication(ByVal visitNo As String) As DataTable
            ' ORDER BY names the qualified t.dmd_medgiventime, so rows sort by the stored
            ' timestamp, not by the formatted text column of the same name.
            Return Fill("SELECT t.dmc_usercode, t.itc_desc, t.dmc_remarks, t.dmc_medgiven, to_char(t.dmd_medgiventime, 'DD/MM/YYYY HH12:MI AM') AS dmd_medgiventime " &
                        "FROM dialysis_medication t" & VisitJoin & "WHERE v.visitno = @p0 ORDER BY t.dmd_medgiventime", visitNo)
        End Function

        Public Function GetUser(ByVal userCode As String) As String
            Dim user As DataTable = Fill("SELECT username FROM users WHERE usercode = @p0", userCode)
            ' Returns "" when no user has the code; with several matches the first wins, and their
            ' order is not fixed without ORDER BY.
            Return If(user.Rows.Count > 0, user.Rows(0)(0).ToString(), "")
        End Function

        Public Function getDialStartTime(ByVal visitNo As String) As DataTable
            ' A null dvd_starttime formats to null, and no row comes back when no visit has the
            ' number.
            Return Fill("SELECT to_char(dvd_starttime, 'DD/MM/YYYY HH12:MI AM') AS starttime, dvc_startstaffcode FROM dialysis_visit WHERE visitno = @p0", visitNo)
        End Function

        Public Function getDialEndTime(ByVal visitNo As String) As DataTable
            Return Fill("SELECT to_char(dvd_endtime, 'DD/MM/YYYY HH12:MI AM') AS endtime, dvc_endstaffcode FROM dialysis_visit WHERE visitno = @p0", visitNo)
        End Function

        Public Function GetHemoDialysisFlowSheetDT(ByVal visitNo As String) As DataTable
            ' The users join is outer, so a reading whose usercode matches no user keeps its place
            ' with username null; readings come in taketime order.
            Return Fill("SELECT t.taketime, t.sbp, t.dbp, t.pulse, t.blodflow, t.vp, t.ap, t.tempdp, t.complication, t.medication, t.route, " &
                        "t.dsn_ufrate, t.dsc_remarks, u.username FROM hd_flowsheet t" & VisitJoin &
                        "LEFT JOIN users u ON u.usercode = t.usercode WHERE v.visitno = @p0 ORDER BY t.taketime", visitNo)
        End Function

        Public Function GetHDPostAssessmentDT(ByVal visitNo As String) As DataTable
            Return Fill("SELECT t.*, d.docname AS doc_name FROM hd_post_assessment t" & VisitJoin &
                        "LEFT JOIN doctor d ON d.docode = t.do_code WHERE v.visitno = @p0", visitNo)
        End Function

        ''' <summary>The patient's first booking after the visit's day, or "".</summary>
        Public Function GetNextDialysisDate(ByVal visitNo As String) As String
            ' min makes this an aggregate, so one row always returns and an empty result prints as
            ' "". The cutoff is midnight after the visit day: for a visit at 14:00, a booking at
            ' 20:00 that day is skipped and one at 08:00 next day counts.
            Return Fill("SELECT to_char(min(b.dbd_bookfrmtime), 'DD/MM/YYYY HH12:MI AM') FROM dialysis_booking b " &
                        "JOIN dialysis_visit v ON v.pt_no = b.pt_no WHERE v.visitno = @p0 " &
                        "AND b.dbd_bookfrmtime >= date_trunc('day', v.dvd_date) + interval '1 day'", visitNo).Rows(0)(0).ToString()
        End Function

        Public Function GetSavedDialysateData(ByVal visitNo As String, ByVal condition As String) As DataTable
            ' Usage rows are listed oldest first, with usc_name null where the usercode has no
            ' user.
            Return Fill("SELECT t.dbc_desc, t.dtc_desc, t.duc_dialyserid, t.dun_fbv, t.dun_volpercentage, u.username AS usc_name, t.dud_date " &
                        "FROM dialyser_usage t" & VisitJoin & "LEFT JOIN users u ON u.usercode = t.usercode " &
                        "WHERE v.visitno = @p0 ORDER BY t.dud_date", visitNo)
        End Function

        ''' <summary>A row for each of the patient's sessions from the first day to the end of the last, in date order.</summary>
        Public Function GetDialysisRecords(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date) As DataTable
            ' The window is half-open on whole days, from fromDate's midnight up to but not
            ' including the midnight after toDate, so all of toDate's day counts whatever its
            ' time. The outer joins keep a visit that lacks a plan, assessment or prescription,
            ' with those columns null.
            Return Fill("SELECT v.dvd_date, v.dv_slno, v.dtc_desc, v.dvn_ldreuseno, pl.dpc_bathcond, a.hpc_bleedfluidloss, pl.dpc_acc_type, " &
                        "pl.dpn_obprewgt, a.hpn_ldprewgt, pl.dpn_obsbp, pl.dpn_obdbp, a.hpn_ldsbp, a.hpn_lddbp, pl.dpc_edema, pr.dpn_dryweight, " &
                        "pl.dpn_duration, pl.dpn_conductivity, pl.dpc_dialysatekplus, a.hpc_uftaken, a.hpn_heparinqty, a.hpn_epo, a.hpn_iron, " &
                        "a.hpc_nursingnotes FROM dialysis_visit v LEFT JOIN dialysis_plan pl ON pl.dv_slno = v.dv_slno " &
                        "LEFT JOIN hd_post_assessment a ON a.dv_slno = v.dv_slno LEFT JOIN dialysis_prescription pr ON pr.dp_slno = v.dp_slno " &
                        "WHERE v.pt_no = @p0 AND v.dvd_date >= @p1 AND v.dvd_date < @p2 ORDER BY v.dvd_date, v.dv_slno",
                        ptNo, fromDate.Date, toDate.Date.AddDays(1))
        End Function

        Public Function GetDialysisTests(ByVal ptNo As String, ByVal fromDate As Date, ByVal toDate As Date, ByVal condition As String) As DataTable
            ' Uses the same whole-day window as GetDialysisRecords; a fromDate later than toDate
            ' gives an empty range and no rows.
            Return Fill("SELECT bmd_date, pdc_print, tsn_result, tsc_result, tsn_from_norm, tsn_to_norm, tsc_units FROM lab_result " &
                        "WHERE pt_no = @p0 AND bmd_date >= @p1 AND bmd_date < @p2 ORDER BY bmd_date, pdc_print",
                        ptNo, fromDate.Date, toDate.Date.AddDays(1))
        End Function

        Public Function LoadAllSessions(ByVal condition As String) As DataTable
            ' The ::time cast orders sessions by the clock time of dsd_fromtime alone.
            Return Fill("SELECT dsc_code, dsc_desc, dsd_fromtime, dsd_totime FROM dialysis_session ORDER BY dsd_fromtime::time")
        End Function

        ''' <summary>The bookings that meet the caller's condition, which names the booking table DB.</summary>
        Public Function GetAppointmentScheduleForReportDt(ByVal condition As String) As DataTable
            ' The condition enters the SQL text as written and must be a non-empty boolean
            ' expression, since WHERE comes right before it; bookings without a session stay, with
            ' dsc_desc null.
            Return Fill("SELECT s.dsc_desc, p.ptc_ptname AS patname, to_char(DB.dbd_bookfrmtime, 'HH12:MI AM') AS stime, DB.equipment " &
                        "FROM dialysis_booking DB JOIN patient p ON p.pt_no = DB.pt_no LEFT JOIN dialysis_session s ON s.dsc_code = DB.dsc_code " &
                        "WHERE " & condition & " ORDER BY DB.dbd_bookfrmtime")
        End Function

    End Class

End Namespace
