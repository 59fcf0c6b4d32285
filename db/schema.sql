-- Tables the dialysis print preview reads, in PostgreSQL. Columns are named as the page reads them.

CREATE OR REPLACE FUNCTION public.to_date(text, text) RETURNS timestamp
    LANGUAGE sql IMMUTABLE AS $$ SELECT pg_catalog.to_timestamp($1, $2)::timestamp $$;

CREATE TABLE hospital (
    hsc_code text PRIMARY KEY,
    hsc_name text,
    hsc_address text,
    hsc_phone text,
    hsc_email text
);

CREATE TABLE users (
    usercode text PRIMARY KEY,
    username text
);

CREATE TABLE doctor (
    docode text PRIMARY KEY,
    docname text,
    docqualification text,
    speciality text
);

CREATE TABLE patient (
    pt_no text PRIMARY KEY,
    ptc_ptname text,
    ptc_loadd1 text,
    ptc_loadd2 text,
    ptc_loadd3 text,
    ptc_loadd4 text,
    ptc_sex text,
    ptd_dob timestamp,
    ptc_email text,
    ptc_mobile text,
    bloodgroup text
);

CREATE TABLE diagnosis (
    pt_no text REFERENCES patient,
    icd_code text,
    icd_desc text,
    icd_level text,
    icd_type text
);

CREATE TABLE immunization (
    pt_no text REFERENCES patient,
    vaccination text,
    given_date timestamp,
    usercode text REFERENCES users,
    end_duedate timestamp,
    nurse_remarks text
);

CREATE TABLE comorbidity (
    cbc_code text PRIMARY KEY,
    cbc_description text
);

CREATE TABLE patient_comorbidity (
    pt_no text REFERENCES patient,
    cbc_code text REFERENCES comorbidity,
    pcc_status text
);

CREATE TABLE dialysis_staff (
    st_code text PRIMARY KEY,
    stc_desc text
);

CREATE TABLE heparin_type (
    htc_code text PRIMARY KEY,
    htc_decription text
);

CREATE TABLE access_type (
    asc_code text PRIMARY KEY,
    asc_desc text
);

CREATE TABLE dialysis_prescription (
    dp_slno integer PRIMARY KEY,
    pt_no text REFERENCES patient,
    dpd_startdate timestamp,
    dfc_desc text,
    dpn_dryweight numeric,
    dtc_desc text,
    dpn_duration numeric,
    dpn_outsidehdcount numeric,
    prc_heparenmodel text,
    acc_desc text,
    acc_type text,
    prn_dosage numeric,
    prn_infuicion numeric,
    prn_pumpspeed numeric,
    prn_dialysate numeric,
    dpc_hbv text,
    dpd_hbv_date timestamp,
    dpc_hcv text,
    dpd_hcv_date timestamp,
    dpc_hiv text,
    dpd_hiv_date timestamp,
    dpc_hbsab text,
    dpd_hbsab_date timestamp,
    dpc_antihbsabresult text,
    dvc_patientstatus text,
    prc_remark text
);

-- One dialysis session, found by the hospital's visit number.
CREATE TABLE dialysis_visit (
    dv_slno integer PRIMARY KEY,
    visitno text UNIQUE NOT NULL,
    pt_no text REFERENCES patient,
    dp_slno integer REFERENCES dialysis_prescription,
    dvd_date timestamp,
    eq_name text,
    dbc_desc text,
    dtc_desc text,
    dvn_pdreuseno numeric,
    dvn_ldreuseno numeric,
    dvc_subjective text,
    dvn_ldprewgt numeric,
    dvn_ldpostwgt numeric,
    dvc_ldmachine text,
    dvn_ldbloodtubings numeric,
    dvc_lddialyzerbrand text,
    dvn_ldfbv numeric,
    dvn_preldsbp numeric,
    dvn_prelddbp numeric,
    dvc_lddialysertype text,
    dvn_ldsbp numeric,
    dvn_lddbp numeric,
    dvd_lddate timestamp,
    dvd_starttime timestamp,
    dvc_startstaffcode text,
    dvd_endtime timestamp,
    dvc_endstaffcode text
);

CREATE TABLE dialysis_plan (
    dv_slno integer PRIMARY KEY REFERENCES dialysis_visit,
    dpc_outsidevaccination text,
    dpn_obprewgt numeric,
    dpn_obwgtgain numeric,
    dpn_obsbp numeric,
    dpn_obdbp numeric,
    dpn_obdppulse numeric,
    dpn_obtemp numeric,
    dpn_obresp numeric,
    dpc_acc_type text REFERENCES access_type,
    dpc_acc_site text,
    dpn_needlesice_a numeric,
    dpn_needlesice_v numeric,
    hdc_avcannulatedby text,
    hdc_catheterpreparedby text,
    hdc_primingdoneby text,
    dpc_bathcond text,
    dpn_bloodflowrate numeric,
    dpn_duration numeric,
    dpn_dialysateflowrate numeric,
    dpn_conductivity numeric,
    dpc_dialysatekplus text,
    dpc_edema text,
    dpn_bolus numeric,
    dpn_lmwh numeric,
    dpn_ufgoal numeric,
    dpn_infusion numeric,
    dpn_heparinfree text,
    dpc_heparinfreereason text,
    dpn_ufprofile numeric,
    htc_code text REFERENCES heparin_type
);

CREATE TABLE hd_question (
    hq_code text PRIMARY KEY,
    hq_group text,
    hq_question text
);

CREATE TABLE hd_checklist (
    dv_slno integer REFERENCES dialysis_visit,
    hq_code text REFERENCES hd_question,
    statusvalue boolean,
    PRIMARY KEY (dv_slno, hq_code)
);

CREATE TABLE dialysis_medication (
    dv_slno integer REFERENCES dialysis_visit,
    dmc_usercode text,
    itc_desc text,
    dmc_remarks text,
    dmc_medgiven text,
    dmd_medgiventime timestamp
);

CREATE TABLE hd_flowsheet (
    dv_slno integer REFERENCES dialysis_visit,
    taketime timestamp,
    sbp numeric,
    dbp numeric,
    pulse numeric,
    blodflow numeric,
    vp numeric,
    ap numeric,
    tempdp numeric,
    complication text,
    medication text,
    route text,
    dsn_ufrate numeric,
    dsc_remarks text,
    usercode text REFERENCES users
);

CREATE TABLE hd_post_assessment (
    dv_slno integer PRIMARY KEY REFERENCES dialysis_visit,
    do_code text REFERENCES doctor,
    hpn_ldprewgt numeric,
    hpn_ldpostwgt numeric,
    hpn_temprature numeric,
    hpn_pulse numeric,
    hpn_ldsbp numeric,
    hpn_lddbp numeric,
    hpn_sisbp numeric,
    hpn_sidbp numeric,
    hpn_stsbp numeric,
    hpn_stdbp numeric,
    hpn_respiration numeric,
    hpc_nursingnotes text,
    hpc_transfusiondetails text,
    hpn_heparinqty numeric,
    hpc_urineoutputdetails text,
    hpc_finalstatus text,
    hpc_bleedfluidloss text,
    hpc_uftaken text,
    hpn_epo numeric,
    hpn_iron numeric
);

CREATE TABLE dialyser_usage (
    dv_slno integer REFERENCES dialysis_visit,
    dbc_desc text,
    dtc_desc text,
    duc_dialyserid text,
    dun_fbv numeric,
    dun_volpercentage numeric,
    dun_bloodtubings numeric,
    usercode text REFERENCES users,
    dud_date timestamp
);

CREATE TABLE lab_result (
    pt_no text REFERENCES patient,
    bmd_date timestamp,
    pdc_print text,
    tsn_result numeric,
    tsc_result text,
    tsn_from_norm numeric,
    tsn_to_norm numeric,
    tsc_units text
);

CREATE TABLE dialysis_session (
    dsc_code text PRIMARY KEY,
    dsc_desc text,
    dsd_fromtime timestamp,
    dsd_totime timestamp
);

CREATE TABLE dialysis_booking (
    pt_no text REFERENCES patient,
    dsc_code text REFERENCES dialysis_session,
    equipment text,
    dbd_bookfrmtime timestamp
);

-- The weekly schedule's TO_DATE must keep the time of day: public.to_date comes before pg_catalog's.
DO $$ BEGIN
    EXECUTE format('ALTER DATABASE %I SET search_path = public, pg_catalog', current_database());
END $$;
