-- Tables read and written by MRD/MRDBarcodePrint.aspx.
CREATE TABLE IF NOT EXISTS doctor (
    doc_code varchar(20) PRIMARY KEY,
    doc_name varchar(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS relation (
    rec_code varchar(20) PRIMARY KEY,
    rec_desc varchar(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS scheme (
    sc_code varchar(20) PRIMARY KEY,
    scc_desc varchar(100) NOT NULL,
    sac_alias varchar(50)
);

CREATE TABLE IF NOT EXISTS patient (
    pt_no varchar(20) PRIMARY KEY,
    ptc_ptname varchar(150) NOT NULL,
    firstname varchar(50),
    middlename varchar(50),
    lastname varchar(50),
    ptd_date date NOT NULL DEFAULT CURRENT_DATE,
    ptc_desc varchar(100),
    ptc_sex char(1),
    ptd_dob date,
    ptn_dayage integer,
    ptn_monthage integer,
    ptn_yearage integer,
    ptc_loadd1 varchar(100),
    ptc_loadd2 varchar(100),
    ptc_loadd3 varchar(100),
    ptc_loadd4 varchar(100),
    ptc_lopin varchar(20),
    ptc_lophone varchar(30),
    ptc_pradd1 varchar(100),
    ptc_pradd2 varchar(100),
    ptc_pradd3 varchar(100),
    ptc_pradd4 varchar(100),
    ptc_prpin varchar(20),
    ptc_prphone varchar(30),
    ptc_nationality varchar(50),
    cfc_passportno varchar(30),
    ptc_civilcardno varchar(30),
    ptc_mobile varchar(30),
    ptc_mrdserno varchar(30),
    rec_code varchar(20),
    ptc_relation varchar(100),
    sc_code varchar(20),
    ptc_barcodeprinted boolean NOT NULL DEFAULT FALSE,
    ptc_cardprinted boolean NOT NULL DEFAULT FALSE
);

CREATE TABLE IF NOT EXISTS patient_insurance (
    ins_no varchar(20) PRIMARY KEY,
    pt_no varchar(20) NOT NULL,
    inc_desc varchar(100) NOT NULL,
    ins_policyno varchar(50)
);

CREATE TABLE IF NOT EXISTS patient_payscheme (
    pt_no varchar(20),
    sc_code varchar(20),
    mhcode varchar(20),
    ptd_validto date,
    PRIMARY KEY (pt_no, sc_code, mhcode)
);
