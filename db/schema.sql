-- Schema of the pharmacy print page: the tables and columns that its BLL queries read,
-- named as the code names them. Loaded by scripts/start.sh; safe to load again.

SET client_min_messages = warning;

CREATE TABLE IF NOT EXISTS hospital (
    hoc_code             varchar(20) PRIMARY KEY,
    hoc_name             varchar(200) NOT NULL,
    hoc_address          varchar(400),
    hoc_phone            varchar(50),
    hon_decimal          integer NOT NULL DEFAULT 0,
    hon_inventorydecimal integer NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS currency (
    cur_code     varchar(10) PRIMARY KEY,
    currancy     varchar(50) NOT NULL,
    coinnotation varchar(50)
);

CREATE TABLE IF NOT EXISTS ph_counter (
    phc_code varchar(20) PRIMARY KEY,
    phc_name varchar(100) NOT NULL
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
