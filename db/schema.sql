-- Schema of the pharmacy print page: the tables and columns that its BLL queries read,
-- named as the code names them. Loaded by scripts/start.sh; safe to load again.

SET client_min_messages = warning;

CREATE TABLE IF NOT EXISTS hospital (
    hoc_code             varchar(20) PRIMARY KEY,
    hoc_name             varchar(200) NOT NULL,
    hoc_address          varchar(400),
    hoc_phone            varchar(50),
    hon_decimal          integer NOT NULL DEFAULT 0,
    hon_inventorydecimal integer NOT NULL DEFAULT 0,
    mhc_gst              char(1) DEFAULT 'Y',  -- N: the hospital prints no tax registration
    mhc_gstin            varchar(30),
    hsc_emergencyphone   varchar(50) DEFAULT '',
    hsc_checkmedgen      boolean DEFAULT false,  -- prescriptions name the generic before the brand
    hsc_genericnameonly  boolean DEFAULT false   -- prescriptions name the generic alone
);

CREATE TABLE IF NOT EXISTS currency (
    cur_code     varchar(10) PRIMARY KEY,
    currancy     varchar(50) NOT NULL,
    coinnotation varchar(50)
);

CREATE TABLE IF NOT EXISTS ph_counter (
    phc_code                 varchar(20) PRIMARY KEY,
    hoc_code                 varchar(20) REFERENCES hospital,
    phc_name                 varchar(100) NOT NULL,
    phc_add4                 varchar(100),
    phc_tinnumber            varchar(30),
    phd_dldate               varchar(60),          -- the drug licence number
    phc_insseparatebillprint char(1) DEFAULT 'N',
    mhc_gst                  char(1) DEFAULT 'Y',  -- Y: GST, V: VAT
    mhc_gstin                varchar(30),
    mhc_b2bbillprint         char(1) DEFAULT 'N',
    ouc_desc                 varchar(100),         -- the outlet
    pcc_desc                 varchar(100),         -- the counter's print name
    phc_rndtype              char(1) DEFAULT 'N',  -- payable rounding: N nearest, F up, B down
    phn_round                numeric(8,2) DEFAULT 0  -- its unit in hundredths (50 = 0.50)
);

CREATE TABLE IF NOT EXISTS app_user (
    usc_code varchar(20) PRIMARY KEY,
    usc_name varchar(100) NOT NULL,
    realname varchar(100)
);

CREATE TABLE IF NOT EXISTS user_menu (
    usc_code       varchar(20) REFERENCES app_user,
    module_code    varchar(10),
    menu_type      varchar(10),
    cmenu_uniqueid varchar(60),
    PRIMARY KEY (usc_code, module_code, menu_type, cmenu_uniqueid)
);

CREATE TABLE IF NOT EXISTS portal_settings (
    hoc_code            varchar(20) PRIMARY KEY REFERENCES hospital,
    psc_defportaluscode varchar(20) REFERENCES app_user
);

CREATE TABLE IF NOT EXISTS patient (
    pt_no               varchar(20) PRIMARY KEY,
    sac_alias           varchar(10),
    hoc_ptname          varchar(150) NOT NULL,
    ptc_sex             char(1) NOT NULL,
    ptc_desc            varchar(50),               -- the patient type
    ptd_dob             date,
    ptd_date            date,                      -- registered on
    ptc_loadd1          varchar(150),
    ptc_loadd2          varchar(150),
    ptc_loadd3          varchar(150),
    ptc_loadd4          varchar(150),
    ptc_lophone         varchar(30),
    ptc_mobile          varchar(30),
    ptc_email           varchar(100),
    occupation          varchar(60),
    marritalstatus      varchar(20),
    religion            varchar(30),
    ptc_nationality     varchar(40),
    nextofkin           varchar(100),
    kinrelation         varchar(30),
    sourceofinformation varchar(60),
    do_code             varchar(20),
    refdoctor           varchar(100),
    reffrom             varchar(100)
);

CREATE TABLE IF NOT EXISTS doctor (
    doc_code        varchar(20) PRIMARY KEY,
    doc_name        varchar(150) NOT NULL,
    doc_qual        varchar(100),
    doc_regno       varchar(50),
    dpc_desc        varchar(100),                  -- the department
    speciality      varchar(100),
    drconsulttype   varchar(30) DEFAULT '',
    directopdnumber varchar(30) DEFAULT '',
    sig             bytea                          -- the signature image
);

CREATE TABLE IF NOT EXISTS customer (
    cu_code   varchar(20) PRIMARY KEY,
    cuc_name  varchar(150) NOT NULL,
    cuc_gstin varchar(30),
    cuc_add1  varchar(150),
    cuc_add2  varchar(150),
    cuc_phone varchar(50),
    cuc_email varchar(100)
);

-- A pharmacy bill; its amounts are numeric(14,3).
CREATE TABLE IF NOT EXISTS ph_bill (
    bmc_slno            integer PRIMARY KEY,
    bm_no               varchar(30) NOT NULL,
    bmc_billnoprefix    varchar(10) DEFAULT '',
    bmc_finyear         varchar(10),
    bmc_cacr            char(1) NOT NULL,          -- C cash, R credit, O OP credit, I IP credit, M complimentary
    bmc_cancel          char(1) NOT NULL DEFAULT 'N',
    bmc_ipop            varchar(2) DEFAULT 'O',
    bmd_date            timestamp NOT NULL,
    pt_no               varchar(20) REFERENCES patient,
    doc_code            varchar(20) REFERENCES doctor,
    phc_code            varchar(20) REFERENCES ph_counter,
    usc_code            varchar(20) REFERENCES app_user,
    cu_code             varchar(20) REFERENCES customer,
    bmc_othercucode     varchar(20) REFERENCES customer,  -- billed the co-pay and deductible of a top-up bill
    b2bcuc_name         varchar(150),
    bmc_mobileno        varchar(30),
    bmn_billtocken      integer DEFAULT 0,
    bmn_yearage         integer DEFAULT 0,
    bmn_monthage        integer DEFAULT 0,
    bmn_dayage          integer DEFAULT 0,
    bmc_loadd1          varchar(150) DEFAULT '',
    bmc_loadd2          varchar(150) DEFAULT '',
    bmc_ponumber        varchar(30),
    bmc_ewaybillno      varchar(30),
    bmc_carriername     varchar(60),
    bmc_checkeduscode   varchar(20) DEFAULT '',
    bmc_dispenseduscode varchar(20) DEFAULT '',
    bdc_no              varchar(20),               -- the bed of an IP bill
    nsc_desc            varchar(60),               -- its nursing station
    bmc_empcode         varchar(20) DEFAULT '',    -- staff credit
    empname             varchar(100),
    bmc_igstbill        char(1) DEFAULT 'N',
    bmc_remark          varchar(300),
    sc_code             varchar(20),
    inc_desc            varchar(150),              -- insurer, policy and scheme of an insured bill
    po_name             varchar(150),
    scc_desc            varchar(150),
    bmn_gramt           numeric(14,3) NOT NULL,
    bmn_cash            numeric(14,3) DEFAULT 0,
    bmn_card            numeric(14,3) DEFAULT 0,
    bmn_cheque          numeric(14,3) DEFAULT 0,
    bmn_credit          numeric(14,3) DEFAULT 0,
    bmn_saletaxcr1      numeric(14,3) DEFAULT 0,
    bmn_cesscr1         numeric(14,3) DEFAULT 0,
    bmn_advamount       numeric(14,3) DEFAULT 0,
    bmn_copayded_credit numeric(14,3) DEFAULT 0,
    rpn_totcopayment    numeric(14,3) DEFAULT 0,
    noninsured          numeric(14,3) DEFAULT 0,
    rpn_ptpayable       numeric(14,3) DEFAULT 0,
    rpn_finalptpayable  numeric(14,3) DEFAULT 0,
    crrecvd             numeric(14,3) DEFAULT 0,
    arnamount           numeric(14,3) DEFAULT 0,
    bmn_printcount      integer NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ph_billdetail (
    bmc_slno              integer REFERENCES ph_bill,
    bdn_lineno            integer,
    it_code               varchar(20) NOT NULL,
    itc_desc              varchar(200) NOT NULL,
    genericname           varchar(200),
    mcc_alias             varchar(30),             -- category
    mfc_alias             varchar(30),             -- manufacturer
    medtype               varchar(10),             -- risk letters R, V, H, Y
    itc_hsncode           varchar(20),
    itc_batchno           varchar(30),
    itd_expdate           date,
    rkc_desc              varchar(60),             -- rack
    rkc_alias             varchar(20),
    ins_phdtlapprovalcode varchar(30),
    bdn_qty               integer NOT NULL,
    bdn_loose             integer NOT NULL DEFAULT 0,
    itc_mrptype           char(1) NOT NULL DEFAULT 'N',  -- N per unit, B per box, else per strip
    itn_mrp               numeric(14,3) NOT NULL,
    itn_originalmrp       numeric(14,3),
    itn_pack              integer NOT NULL DEFAULT 1,
    itn_strip             integer NOT NULL DEFAULT 1,
    pbc_itc_breakable     char(1) NOT NULL DEFAULT 'N',
    pbn_itn_breakqty      integer NOT NULL DEFAULT 1,
    detdisamt             numeric(14,3) NOT NULL DEFAULT 0,
    detcoamt              numeric(14,3) NOT NULL DEFAULT 0,
    cramt                 numeric(14,3) NOT NULL DEFAULT 0,
    taxableamt            numeric(14,3) NOT NULL DEFAULT 0,
    txn_salper            numeric(6,2) NOT NULL DEFAULT 0,
    bmn_saletax           numeric(14,3) NOT NULL DEFAULT 0,
    cessperc              numeric(6,2) NOT NULL DEFAULT 0,
    bmn_cess              numeric(14,3) NOT NULL DEFAULT 0,
    bdn_cgstper           numeric(6,2) NOT NULL DEFAULT 0,
    bdn_cgstamt           numeric(14,3) NOT NULL DEFAULT 0,
    bdn_sgstper           numeric(6,2) NOT NULL DEFAULT 0,
    bdn_sgstamt           numeric(14,3) NOT NULL DEFAULT 0,
    bdn_igstper           numeric(6,2) NOT NULL DEFAULT 0,
    bdn_igstamt           numeric(14,3) NOT NULL DEFAULT 0,
    rpc_scheme            char(1) NOT NULL DEFAULT 'N',  -- line covered by the insurance scheme
    bdn_returned          char(1) NOT NULL DEFAULT 'N',
    PRIMARY KEY (bmc_slno, bdn_lineno)
);

-- The prescription lines behind a bill's items.
CREATE TABLE IF NOT EXISTS ph_billpresc (
    bmc_slno     integer REFERENCES ph_bill,
    it_code      varchar(20),
    unc_desc     varchar(30),                      -- unit of measure
    vsc_strength varchar(30),
    vsn_qty      varchar(10),                      -- dose
    dosage       varchar(30),                      -- frequency
    days         integer,
    period_type  varchar(20),
    mr_desc      varchar(30),                      -- route
    remarks      varchar(200),
    ouc_desc     varchar(100),                     -- requesting outlet
    PRIMARY KEY (bmc_slno, it_code)
);

-- The medicine request (indent) of an IP bill.
CREATE TABLE IF NOT EXISTS ph_medrequest (
    dr_slno  integer PRIMARY KEY,
    bmc_slno integer REFERENCES ph_bill,
    pt_no    varchar(20),
    drd_date date NOT NULL,
    usc_code varchar(20) REFERENCES app_user
);

-- How a bill was paid, mode by mode.
CREATE TABLE IF NOT EXISTS ph_billpayment (
    bmc_slno     integer PRIMARY KEY REFERENCES ph_bill,
    cash         numeric(14,3) DEFAULT 0,
    card         numeric(14,3) DEFAULT 0,
    cheque       numeric(14,3) DEFAULT 0,
    credit       numeric(14,3) DEFAULT 0,
    bank         numeric(14,3) DEFAULT 0,
    bp_code      varchar(10) DEFAULT '',           -- payment type
    bpc_paytypes varchar(30),
    bkc_code     varchar(10) DEFAULT '',           -- bank
    bkc_desc     varchar(60)
);

CREATE TABLE IF NOT EXISTS ph_pettycash (
    pcc_slno   integer PRIMARY KEY,
    pc_no      varchar(30) NOT NULL,
    pcd_date   date NOT NULL,
    cashtype   varchar(30) NOT NULL,
    pcc_cancel char(1) NOT NULL DEFAULT 'N',
    phc_code   varchar(20) REFERENCES ph_counter
);

CREATE TABLE IF NOT EXISTS ph_pettycash_line (
    pcc_slno   integer REFERENCES ph_pettycash,
    pcl_lineno integer,
    pcc_desc   varchar(200) NOT NULL,
    totamt     numeric(14,3) NOT NULL,
    PRIMARY KEY (pcc_slno, pcl_lineno)
);

-- A medicine return against a bill; its lines point at the bill's lines.
CREATE TABLE IF NOT EXISTS ph_medreturn (
    mrc_slno             integer PRIMARY KEY,
    mr_no                varchar(30) NOT NULL,
    mrd_date             timestamp NOT NULL,
    bmc_slno             integer NOT NULL REFERENCES ph_bill,
    mrc_cacr             char(1) NOT NULL,
    mrc_igstbill         char(1) NOT NULL DEFAULT 'N',
    mrc_cancel           char(1) NOT NULL DEFAULT 'N',
    phc_code             varchar(20) REFERENCES ph_counter,
    usc_code             varchar(20) REFERENCES app_user,
    mrc_remarks          varchar(300),
    mrn_gramt            numeric(14,3) NOT NULL,
    mrn_disamt           numeric(14,3) NOT NULL DEFAULT 0,
    bmn_rtcredit         numeric(14,3) NOT NULL DEFAULT 0,
    rpn_finalrtptpayable numeric(14,3) NOT NULL,
    nonisured            numeric(14,3) DEFAULT 0,
    mrn_printcount       integer NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ph_medreturndetail (
    mrc_slno      integer REFERENCES ph_medreturn,
    bdn_lineno    integer,
    retqty        integer NOT NULL,
    retloose      integer NOT NULL DEFAULT 0,
    detlmrnamount numeric(14,3) NOT NULL,
    detldiscamt   numeric(14,3) NOT NULL DEFAULT 0,
    mrn_saletax   numeric(14,3) NOT NULL DEFAULT 0,
    mrn_cess      numeric(14,3) NOT NULL DEFAULT 0,
    mrn_cgstper   numeric(6,2) NOT NULL DEFAULT 0,
    mrn_cgstamt   numeric(14,3) NOT NULL DEFAULT 0,
    mrn_sgstper   numeric(6,2) NOT NULL DEFAULT 0,
    mrn_sgstamt   numeric(14,3) NOT NULL DEFAULT 0,
    mrn_igstper   numeric(6,2) NOT NULL DEFAULT 0,
    mrn_igstamt   numeric(14,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (mrc_slno, bdn_lineno)
);

-- A doctor's prescription of medicines for a visit.
CREATE TABLE IF NOT EXISTS ph_prescription (
    dr_slno   varchar(20) PRIMARY KEY,
    pt_no     varchar(20) REFERENCES patient,
    vsc_slno  varchar(20),
    do_code   varchar(20) REFERENCES doctor,
    drd_date  timestamp,
    ins_slno  varchar(20)
);

CREATE TABLE IF NOT EXISTS ph_prescriptiondetail (
    dr_slno    varchar(20) REFERENCES ph_prescription,
    lineno     integer,
    itc_desc   varchar(200) NOT NULL,              -- brand
    cmc_desc   varchar(200),                       -- generic
    strength   varchar(30),
    dosage     numeric(8,2),
    uom        varchar(30),
    frequency  varchar(30),
    route      varchar(30),
    days       varchar(30),
    remarks    varchar(200),
    reqqty     integer,
    PRIMARY KEY (dr_slno, lineno)
);

CREATE TABLE IF NOT EXISTS pt_allergy (
    pt_no        varchar(20) REFERENCES patient,
    lineno       integer,
    meddesc      varchar(200),
    gen_desc     varchar(200),
    otherallergy varchar(200),
    PRIMARY KEY (pt_no, lineno)
);

CREATE TABLE IF NOT EXISTS insurance (
    ins_slno          varchar(20) PRIMARY KEY,
    insurancememberid varchar(40) DEFAULT '',
    policynumber      varchar(40) DEFAULT ''
);

-- An outpatient consultation: its advice, review date and whether the doctor signed it.
CREATE TABLE IF NOT EXISTS op_consult (
    vsc_slno       varchar(20),
    pt_no          varchar(20) REFERENCES patient,
    do_code        varchar(20) REFERENCES doctor,
    opc_cancel     char(1) NOT NULL DEFAULT 'N',
    ptc_otheradv   text,
    reviewdate     date,
    signauthorized char(1) NOT NULL DEFAULT 'N',
    PRIMARY KEY (vsc_slno, pt_no, do_code)
);

CREATE TABLE IF NOT EXISTS appointment (
    do_code  varchar(20) REFERENCES doctor,
    pt_no    varchar(20) REFERENCES patient,
    app_date date,
    token    integer NOT NULL,
    PRIMARY KEY (do_code, pt_no, app_date)
);
