-- The passport's database. The passport's own tables: its groups and parameters, the entries
-- saved against visits, and each doctor's selection of doctors.
CREATE TABLE dp_group (
    dgn_slno serial PRIMARY KEY,
    dgc_desc varchar(100) NOT NULL
);
-- A parameter shows a lab test (pd_code, with result type V: value, R: verified, B: billed),
-- a vital sign (dpc_vitalfield, result type V: value, else a tick) or an entry of the
-- passport's own (dpc_fieldtype T: text, D: date, C: checkbox).
CREATE TABLE dp_parameter (
    dpn_slno serial PRIMARY KEY,
    dgn_slno int NOT NULL REFERENCES dp_group,
    dpc_desc varchar(100) NOT NULL,
    pd_code varchar(20),
    dpc_resulttype char(1),
    dpc_vitalfield varchar(30),
    dpc_fieldtype char(1)
);
CREATE TABLE dp_details (
    ddn_slno serial PRIMARY KEY,
    dpn_slno int NOT NULL REFERENCES dp_parameter,
    vsc_slno varchar(20) NOT NULL,
    do_code varchar(20),
    pt_no varchar(20) NOT NULL,
    ddc_textvalue varchar(500),
    ddd_datevalue date
);
CREATE TABLE dp_doctor (
    ddr_docode varchar(20) NOT NULL,
    do_code varchar(20) NOT NULL,
    PRIMARY KEY (ddr_docode, do_code)
);

-- The larger program's tables, with only the columns the passport reads.
CREATE TABLE doctor (
    do_code varchar(20) PRIMARY KEY,
    doc_name varchar(100) NOT NULL,
    ho_code varchar(20) NOT NULL
);
CREATE TABLE op_visit (
    vsc_slno varchar(20) PRIMARY KEY,
    pt_no varchar(20) NOT NULL,
    do_code varchar(20) NOT NULL,
    visit_date date NOT NULL
);
CREATE TABLE lab_bill (
    bmd_slno serial PRIMARY KEY,
    pt_no varchar(20) NOT NULL,
    pd_code varchar(20) NOT NULL,
    bmd_date timestamp NOT NULL,
    bmd_coll timestamp
);
CREATE TABLE lab_result (
    bmd_slno int NOT NULL REFERENCES lab_bill,
    tsc_pdcodesub varchar(20),
    tsc_checked char(1),
    tsc_result varchar(100),
    tsn_result numeric
);
CREATE TABLE vitals (
    vsd_slno serial PRIMARY KEY,
    pt_no varchar(20) NOT NULL,
    vsd_date date NOT NULL,
    temperature numeric, pulse numeric, respiration numeric, sbp numeric, dbp numeric, weight numeric,
    height numeric, bmi numeric, bsa numeric, hr numeric, headc numeric, birthweight numeric,
    waistc numeric, ews numeric, hipc numeric, midarmc numeric, headneckc numeric, crt numeric,
    spo2 numeric, bglevel numeric, painscore numeric
);

-- A short seed of passport parameters, one of each kind.
INSERT INTO dp_group (dgc_desc) VALUES ('Investigations'), ('Examination'), ('Care');
INSERT INTO dp_parameter (dgn_slno, dpc_desc, pd_code, dpc_resulttype, dpc_vitalfield, dpc_fieldtype) VALUES
    (1, 'HbA1c', 'HBA1C', 'V', NULL, NULL),
    (1, 'Lipid profile', 'LIPID', 'R', NULL, NULL),
    (1, 'Urine microalbumin', 'UMA', 'B', NULL, NULL),
    (2, 'Blood pressure', NULL, 'V', 'SBP', NULL),
    (3, 'Diet advice', NULL, NULL, NULL, 'T'),
    (3, 'Next eye review', NULL, NULL, NULL, 'D'),
    (3, 'Foot examination done', NULL, NULL, NULL, 'C');
