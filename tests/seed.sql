-- The tests' own data, loaded by tests/run.sh before they run; loading it again resets it.
SET client_min_messages = warning;
DELETE FROM ph_medreturndetail WHERE mrc_slno >= 9000;
DELETE FROM ph_medreturn WHERE mrc_slno >= 9000;
DELETE FROM ph_pettycash_line WHERE pcc_slno >= 9000;
DELETE FROM ph_pettycash WHERE pcc_slno >= 9000;
INSERT INTO hospital VALUES ('H1', 'City Care Hospital', '12 Main Road', '555-0100', 3, 3)
    ON CONFLICT (hoc_code) DO UPDATE SET hoc_name = EXCLUDED.hoc_name, hoc_address = EXCLUDED.hoc_address,
        hoc_phone = EXCLUDED.hoc_phone, hon_decimal = 3, hon_inventorydecimal = 3;
INSERT INTO currency VALUES ('OMR', 'Rial', 'Baisa') ON CONFLICT (cur_code) DO NOTHING;
INSERT INTO ph_counter (phc_code, phc_name) VALUES ('C1', 'Main Counter') ON CONFLICT (phc_code) DO NOTHING;

INSERT INTO ph_pettycash VALUES (9001, 'PC-9001', '2026-12-01', 'Expense', 'N', 'C1'),
                                (9002, 'PC-9002', '2026-12-02', 'Receipt', 'C', 'C1');
INSERT INTO ph_pettycash_line VALUES (9001, 1, 'Tea supplies', 12.5), (9001, 2, 'Courier <fast>', 7.25),
                                     (9002, 1, 'Refund', 3), (9002, 2, 'Stamps', 1);

-- Bills
DELETE FROM ph_billpayment WHERE bmc_slno >= 9000;
DELETE FROM ph_billpresc WHERE bmc_slno >= 9000;
DELETE FROM ph_medrequest WHERE bmc_slno >= 9000;
DELETE FROM ph_billdetail WHERE bmc_slno >= 9000;
DELETE FROM ph_bill WHERE bmc_slno >= 9000;
INSERT INTO app_user VALUES ('U1', 'asha', 'Asha Menon'), ('U2', 'ravi', 'Ravi Kumar') ON CONFLICT (usc_code) DO NOTHING;
DELETE FROM user_menu WHERE usc_code IN ('U1', 'U2');
INSERT INTO user_menu VALUES ('U2', 'PB', 'S', 'ALLOW_ORIGINAL_BILL_PRINT');
INSERT INTO portal_settings VALUES ('H1', 'U1') ON CONFLICT (hoc_code) DO NOTHING;
INSERT INTO hospital (hoc_code, hoc_name) VALUES ('H2', 'Second Hospital') ON CONFLICT (hoc_code) DO NOTHING;
INSERT INTO portal_settings VALUES ('H2', 'U2') ON CONFLICT (hoc_code) DO NOTHING;
UPDATE ph_counter SET hoc_code = 'H1', phd_dldate = 'DL-20/21-778', mhc_gst = 'Y', mhc_gstin = '27AAAPH1234C1Z5',
    mhc_b2bbillprint = 'N', ouc_desc = 'OP Pharmacy', pcc_desc = 'Counter 1', phc_tinnumber = 'TIN-55' WHERE phc_code = 'C1';
INSERT INTO ph_counter (phc_code, hoc_code, phc_name, mhc_gst, mhc_gstin, mhc_b2bbillprint, ouc_desc, pcc_desc)
    VALUES ('C2', 'H1', 'Wholesale Counter', 'Y', '27AAAPH1234C1Z5', 'Y', 'Wholesale', 'Counter 2') ON CONFLICT (phc_code) DO NOTHING;
INSERT INTO patient VALUES ('P1', 'Mr.', 'john mathew', 'M', 'General') ON CONFLICT (pt_no) DO NOTHING;
INSERT INTO doctor VALUES ('D1', 'Dr. Priya Nair', 'MBBS, MD', 'REG-4411', 'General Medicine') ON CONFLICT (doc_code) DO NOTHING;
INSERT INTO customer VALUES ('CU1', 'Apex Traders', '29ABCDE1234F1Z5', '4 Market Street', 'Pune', '555-0199', 'buy@apex.test')
    ON CONFLICT (cu_code) DO NOTHING;

INSERT INTO ph_bill (bmc_slno, bm_no, bmc_finyear, bmc_cacr, bmd_date, pt_no, doc_code, phc_code, usc_code, cu_code,
        bmn_yearage, bmc_loadd1, bmn_gramt, bmn_cash, rpn_ptpayable, rpn_finalptpayable)
    VALUES (9101, 'PB-9101', '2026-27', 'C', '2026-12-10 10:30:45', 'P1', 'D1', 'C1', 'U1', NULL, 42, 'Hill Road', 70, 70, 70, 70),
           (9102, 'PB-9102', '2026-27', 'C', '2026-12-11 09:05:00', 'P1', 'D1', 'C2', 'U1', 'CU1', 42, 'Hill Road', 70, 70, 70, 70);
INSERT INTO ph_billdetail (bmc_slno, bdn_lineno, it_code, itc_desc, itc_hsncode, itc_batchno, itd_expdate, bdn_qty, itn_mrp,
        taxableamt, bdn_cgstper, bdn_cgstamt, bdn_sgstper, bdn_sgstamt)
    SELECT b, l, it, d, h, bt, e::date, q, m, t, 0, 0, 0, 0
    FROM (VALUES (1, 'IT1', 'Paracetamol', '3004', 'B-771', '2027-08-31', 10, 2.0, 20.0),
                 (2, 'IT2', 'Amoxicillin', '3004', 'B-905', '2027-03-31', 5, 10.0, 50.0)) AS v(l, it, d, h, bt, e, q, m, t),
         (VALUES (9101), (9102)) AS bills(b);

-- Normal and top-up bills: C3 prints without GST, C4 in VAT mode.
INSERT INTO ph_counter (phc_code, hoc_code, phc_name, mhc_gst, mhc_gstin, ouc_desc, pcc_desc, phd_dldate)
    VALUES ('C3', 'H1', 'Retail Counter', 'N', NULL, 'Retail', 'Counter 3', 'DL-33'),
           ('C4', 'H1', 'Insurance Counter', 'V', 'VAT-8812', 'Insurance', 'Counter 4', 'DL-44') ON CONFLICT (phc_code) DO NOTHING;
INSERT INTO customer (cu_code, cuc_name, cuc_gstin) VALUES ('CU2', 'Gulf Assurance', NULL) ON CONFLICT (cu_code) DO NOTHING;
INSERT INTO ph_bill (bmc_slno, bm_no, bmc_finyear, bmc_cacr, bmd_date, pt_no, doc_code, phc_code, usc_code, cu_code, bmc_othercucode,
        bmn_yearage, bmc_loadd1, bmn_gramt, bmn_cash, bmn_credit, rpn_ptpayable, rpn_finalptpayable, bmn_copayded_credit)
    VALUES (9201, 'PB-9201', '2026-27', 'C', '2026-12-12 11:00:00', 'P1', 'D1', 'C1', 'U1', NULL, NULL, 42, 'Hill Road', 70, 70, 0, 70, 70, 0),
           (9301, 'PB-9301', '2026-27', 'R', '2026-12-13 12:00:00', 'P1', 'D1', 'C4', 'U1', 'CU1', 'CU2', 42, 'Hill Road', 70, 10, 60, 10, 10, 10);
INSERT INTO ph_billdetail (bmc_slno, bdn_lineno, it_code, itc_desc, itc_hsncode, itc_batchno, itd_expdate, bdn_qty, itn_mrp,
        taxableamt, cramt, detcoamt)
    SELECT b, l, it, d, '3004', bt, e::date, q, m, t, cr, co
    FROM (VALUES (1, 'IT1', 'Paracetamol', 'B-771', '2027-08-31', 10, 2.0, 20.0, 16.5, 3.5),
                 (2, 'IT2', 'Amoxicillin', 'B-905', '2027-03-31', 5, 10.0, 50.0, 43.5, 6.5)) AS v(l, it, d, bt, e, q, m, t, cr, co),
         (VALUES (9201), (9301)) AS bills(b);

-- Insured and settled bills: 9401 an insured OP credit bill, 9402 a cash bill, 9403 a credit bill.
INSERT INTO ph_bill (bmc_slno, bm_no, bmc_finyear, bmc_cacr, bmd_date, pt_no, doc_code, phc_code, usc_code, bmn_yearage,
        bmc_loadd1, bmn_gramt, bmn_credit, rpn_totcopayment, rpn_ptpayable, rpn_finalptpayable, arnamount, inc_desc, po_name, scc_desc)
    VALUES (9401, 'PB-9401', '2026-27', 'O', '2026-12-14 08:15:00', 'P1', 'D1', 'C1', 'U1', 42, 'Hill Road', 275, 230, 35, 35, 35, 20,
            'Star Health', 'Gold Plan', 'Corporate'),
           (9402, 'PB-9402', '2026-27', 'C', '2026-12-14 09:15:00', 'P1', 'D1', 'C1', 'U1', 42, 'Hill Road', 275, 0, 35, 273, 273, 273,
            NULL, NULL, NULL),
           (9403, 'PB-9403', '2026-27', 'R', '2026-12-14 10:15:00', 'P1', 'D1', 'C1', 'U1', 42, 'Hill Road', 275, 0, 35, 273, 273, 0,
            NULL, NULL, NULL);
INSERT INTO ph_billdetail (bmc_slno, bdn_lineno, it_code, itc_desc, itc_batchno, itd_expdate, bdn_qty, bdn_loose, itn_mrp,
        pbc_itc_breakable, pbn_itn_breakqty, bmn_saletax, bmn_cess, detdisamt, detcoamt, rpc_scheme)
    SELECT b, l, it, d, bt, e::date, q, lo, m, br, bq, tx, ce, di, co, 'Y'
    FROM (VALUES (1, 'IT1', 'Paracetamol', 'B-771', '2027-08-31', 2, 0, 100.0, 'N', 1, 5.0, 1.0, 10.0, 20.0),
                 (2, 'IT2', 'Amoxicillin', 'B-905', '2027-03-31', 1, 5, 50.0, 'Y', 10, 3.0, 0.0, 0.0, 15.0))
             AS v(l, it, d, bt, e, q, lo, m, br, bq, tx, ce, di, co),
         (VALUES (9401), (9402), (9403)) AS bills(b);

-- Medicine returns: 9501 returns part of both lines of bill 9101, 9502 part of B2B bill 9102.
UPDATE hospital SET mhc_gst = 'Y', mhc_gstin = 'HOSP-GST-1' WHERE hoc_code = 'H1';
INSERT INTO ph_medreturn (mrc_slno, mr_no, mrd_date, bmc_slno, mrc_cacr, phc_code, usc_code, mrn_gramt, rpn_finalrtptpayable)
    VALUES (9501, 'MR-9501', '2026-12-12 16:20:00', 9101, 'C', 'C1', 'U1', 28, 28),
           (9502, 'MR-9502', '2026-12-12 17:20:00', 9102, 'C', 'C2', 'U1', 28, 28);
INSERT INTO ph_medreturndetail (mrc_slno, bdn_lineno, retqty, detlmrnamount)
    SELECT r, l, q, a FROM (VALUES (1, 4, 8.0), (2, 2, 20.0)) AS v(l, q, a), (VALUES (9501), (9502)) AS returns(r);
-- 9503 returns from an IP bill, 9504 is an IGST return, 9505 a complimentary return.
INSERT INTO ph_bill (bmc_slno, bm_no, bmc_cacr, bmc_ipop, bdc_no, nsc_desc, bmd_date, pt_no, doc_code, phc_code, usc_code, bmn_gramt)
    VALUES (9103, 'PB-9103', 'I', 'IP', 'BED-7', 'Ward A', '2026-12-11 09:05:00', 'P1', 'D1', 'C1', 'U1', 20);
INSERT INTO ph_billdetail (bmc_slno, bdn_lineno, it_code, itc_desc, genericname, itc_batchno, itd_expdate, bdn_qty, itn_mrp)
    VALUES (9103, 1, 'IT1', 'Paracetamol', 'Acetaminophen', 'B-771', '2027-08-31', 10, 2.0);
INSERT INTO ph_medreturn (mrc_slno, mr_no, mrd_date, bmc_slno, mrc_cacr, mrc_igstbill, phc_code, usc_code, mrn_gramt, rpn_finalrtptpayable)
    VALUES (9503, 'MR-9503', '2026-12-12 18:00:00', 9103, 'I', 'N', 'C1', 'U1', 4, 4),
           (9504, 'MR-9504', '2026-12-12 18:30:00', 9101, 'C', 'Y', 'C1', 'U1', 8, 8),
           (9505, 'MR-9505', '2026-12-12 19:00:00', 9101, 'M', 'N', 'C1', 'U1', 8, 8);
INSERT INTO ph_medreturndetail (mrc_slno, bdn_lineno, retqty, detlmrnamount, mrn_igstper, mrn_igstamt)
    VALUES (9503, 1, 2, 4.0, 0, 0), (9504, 1, 4, 8.0, 12, 0.96), (9505, 1, 4, 8.0, 0, 0);

-- Balance bills: 9601 had its first item returned by 9601, 9602 had everything returned by 9602.
-- Counters C5 to C8 round the payable: nearest to 0.50, up to 0.50, down to 0.50, nearest to 1.00.
INSERT INTO ph_counter (phc_code, hoc_code, phc_name, phc_rndtype, phn_round)
    VALUES ('C5', 'H1', 'Round N', 'N', 50), ('C6', 'H1', 'Round F', 'F', 50), ('C7', 'H1', 'Round B', 'B', 50),
           ('C8', 'H1', 'Round N1', 'N', 100) ON CONFLICT (phc_code) DO NOTHING;
INSERT INTO ph_bill (bmc_slno, bm_no, bmc_cacr, bmd_date, pt_no, doc_code, phc_code, usc_code, bmc_loadd1, bmn_gramt)
    VALUES (9601, 'PB-9601', 'C', '2026-12-09 10:00:00', 'P1', 'D1', 'C1', 'U1', 'Hill Road', 172.74),
           (9602, 'PB-9602', 'C', '2026-12-09 11:00:00', 'P1', 'D1', 'C1', 'U1', 'Hill Road', 10);
INSERT INTO ph_billdetail (bmc_slno, bdn_lineno, it_code, itc_desc, itc_batchno, itd_expdate, bdn_qty, itn_mrp)
    VALUES (9601, 1, 'IT1', 'Paracetamol', 'B-771', '2027-08-31', 2, 5.00),
           (9601, 2, 'IT3', 'Cetirizine', 'B-310', '2027-05-31', 3, 20.58),
           (9601, 3, 'IT4', 'Insulin', 'B-402', '2027-01-31', 1, 101.00),
           (9602, 1, 'IT1', 'Paracetamol', 'B-771', '2027-08-31', 2, 5.00);
INSERT INTO ph_medreturn (mrc_slno, mr_no, mrd_date, bmc_slno, mrc_cacr, phc_code, usc_code, mrn_gramt, rpn_finalrtptpayable)
    VALUES (9601, 'MR-9601', '2026-12-10 10:00:00', 9601, 'C', 'C1', 'U1', 10, 10),
           (9602, 'MR-9602', '2026-12-10 11:00:00', 9602, 'C', 'C1', 'U1', 10, 10);
INSERT INTO ph_medreturndetail (mrc_slno, bdn_lineno, retqty, detlmrnamount) VALUES (9601, 1, 2, 10.0), (9602, 1, 2, 10.0);

-- Prescriptions: 7001 by D1 (signature a PNG), 7002 by D2 (signature bytes that are no image).
DELETE FROM appointment WHERE pt_no = 'P1';
DELETE FROM op_consult WHERE pt_no = 'P1';
DELETE FROM pt_allergy WHERE pt_no = 'P1';
DELETE FROM ph_prescriptiondetail WHERE dr_slno IN ('7001', '7002');
DELETE FROM ph_prescription WHERE dr_slno IN ('7001', '7002');
UPDATE hospital SET hsc_emergencyphone = '555-0911', hsc_checkmedgen = false, hsc_genericnameonly = false WHERE hoc_code = 'H1';
UPDATE patient SET ptd_dob = '1984-05-06', ptd_date = '2020-01-15', ptc_loadd1 = 'Hill Road', ptc_loadd2 = 'Kochi',
    ptc_mobile = '98470 12345', ptc_email = 'john@example.test', occupation = 'Teacher' WHERE pt_no = 'P1';
UPDATE doctor SET speciality = 'Internal Medicine', drconsulttype = 'New', directopdnumber = 'OPD-12',
    sig = decode('iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNkYPhfDwAChwGA60e6kgAAAABJRU5ErkJggg==', 'base64')
    WHERE doc_code = 'D1';
INSERT INTO doctor (doc_code, doc_name, doc_qual, dpc_desc, sig) VALUES ('D2', 'Dr. Arun Rao', 'MBBS', 'Pediatrics', 'not an image')
    ON CONFLICT (doc_code) DO UPDATE SET sig = EXCLUDED.sig;
INSERT INTO insurance VALUES ('INS1', 'MEM-555', 'POL-1'), ('INS2', '', 'POL-9') ON CONFLICT (ins_slno) DO NOTHING;
INSERT INTO ph_prescription VALUES ('7001', 'P1', 'V1', 'D1', '2026-12-15 09:30:00', 'INS1'),
                                   ('7002', 'P1', 'V2', 'D2', '2026-12-15 10:30:00', 'INS2');
INSERT INTO ph_prescriptiondetail VALUES
    ('7001', 1, 'Crocin', 'Paracetamol', '500 mg', 1, 'Tablet', '1-0-1', 'Oral', '5 Days', 'after food', 10),
    ('7001', 2, 'Mox', 'Amoxicillin', '250 mg', 2, 'Capsule', '1-1-1', 'Oral', '7 Days', 'before food', 42),
    ('7002', 1, 'Crocin', 'Paracetamol', '500 mg', 1, 'Tablet', '0-0-1', 'Oral', '3 Days', '', 3);
INSERT INTO pt_allergy VALUES ('P1', 1, 'Penicillin G', 'Penicillin', NULL), ('P1', 2, NULL, NULL, 'Dust');
INSERT INTO op_consult (vsc_slno, pt_no, do_code, ptc_otheradv, reviewdate, signauthorized)
    VALUES ('V1', 'P1', 'D1', 'Drink plenty of water', '2026-12-22', 'Y'), ('V2', 'P1', 'D2', '', NULL, 'Y');
INSERT INTO appointment VALUES ('D1', 'P1', '2026-12-22', 14);
