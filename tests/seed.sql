-- The tests' own data, loaded by tests/run.sh before they run; loading it again resets it.
SET client_min_messages = warning;
DELETE FROM ph_pettycash_line WHERE pcc_slno >= 9000;
DELETE FROM ph_pettycash WHERE pcc_slno >= 9000;
INSERT INTO hospital VALUES ('H1', 'City Care Hospital', '12 Main Road', '555-0100', 3, 3)
    ON CONFLICT (hoc_code) DO UPDATE SET hoc_name = EXCLUDED.hoc_name, hoc_address = EXCLUDED.hoc_address,
        hoc_phone = EXCLUDED.hoc_phone, hon_decimal = 3, hon_inventorydecimal = 3;
INSERT INTO currency VALUES ('OMR', 'Rial', 'Baisa') ON CONFLICT (cur_code) DO NOTHING;
INSERT INTO ph_counter VALUES ('C1', 'Main Counter') ON CONFLICT (phc_code) DO NOTHING;

INSERT INTO ph_pettycash VALUES (9001, 'PC-9001', '2026-12-01', 'Expense', 'N', 'C1'),
                                (9002, 'PC-9002', '2026-12-02', 'Receipt', 'C', 'C1');
INSERT INTO ph_pettycash_line VALUES (9001, 1, 'Tea supplies', 12.5), (9001, 2, 'Courier <fast>', 7.25),
                                     (9002, 1, 'Refund', 3), (9002, 2, 'Stamps', 1);
