-- The antenatal card's tables; loaded by the start and test commands, safe to load again.
CREATE TABLE IF NOT EXISTS blood_group (
    bg_code varchar(10) PRIMARY KEY,
    bgc_alias varchar(20) NOT NULL
);
INSERT INTO blood_group (bg_code, bgc_alias) VALUES
    ('APOS', 'A+'), ('ANEG', 'A-'), ('BPOS', 'B+'), ('BNEG', 'B-'),
    ('ABPOS', 'AB+'), ('ABNEG', 'AB-'), ('OPOS', 'O+'), ('ONEG', 'O-')
ON CONFLICT DO NOTHING;

CREATE TABLE IF NOT EXISTS op_consultation (
    opn_key bigserial PRIMARY KEY,
    doctor_code varchar(20) NOT NULL,
    visit_slno varchar(20) NOT NULL,
    patient_no varchar(20) NOT NULL,
    visit_date date,
    user_code varchar(20),
    UNIQUE (visit_slno, patient_no, doctor_code)
);

CREATE TABLE IF NOT EXISTS antenatal_card (
    opn_key bigint PRIMARY KEY REFERENCES op_consultation,
    ann_startopnkey bigint NOT NULL,
    anc_husname text, anc_maturity text, menstrual text, and_phyexamdate date,
    gravida text, para text, tot_abortion integer, tot_live_birth integer,
    lmp date, edd date, bg_code varchar(10) REFERENCES blood_group, anc_ict text,
    anc_maritalhist text, us_fl text,
    anc_usg1 text, anc_usg2 text, anc_usg3 text, anc_usg4 text, anc_usg5 text,
    anc_medicalhist text, anc_pastsurgical text, anc_allergies text, anc_others text,
    da_antenotes text, anc_review text, anc_obstetricschart char(1)
);

CREATE TABLE IF NOT EXISTS antenatal_course (
    ac_slno bigserial PRIMARY KEY,
    opn_key bigint NOT NULL REFERENCES op_consultation,
    ac_date date, ac_weight numeric, ac_bp text, acc_ut text, ac_presentn text,
    ac_fh text, ac_comm text, acc_complaints text
);

CREATE TABLE IF NOT EXISTS obstetrics_remarks (
    orn_slno bigserial PRIMARY KEY,
    opn_key bigint NOT NULL REFERENCES op_consultation,
    ord_date date, orc_haemoglobin text, orc_platelet text, orc_bt text, orc_ct text,
    orc_hbsag text, orc_vrdl text, orc_hiv text, orc_tsh text, orc_gtt text, orc_rbs text
);
