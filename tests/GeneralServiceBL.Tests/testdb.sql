-- Rows for the GeneralServiceBL tests (loaded by TestDatabase as user ins).

DELETE FROM cnfgtr_user_mstr WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_user_mstr (userid, upassword) VALUES ('GSBL_TEST', 'Secret#1');
DELETE FROM cnfgtr_grp_user WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_grp_user VALUES ('UW_APPROVER', 'GSBL_TEST');
DELETE FROM ins.cnfgtr_udtype_mstr WHERE txt_udtype_code = 'F00006';
INSERT INTO ins.cnfgtr_udtype_mstr VALUES ('F00006', 2, DATE '2000-01-01', NULL);

-- G19 fixed-page buttons
DELETE FROM confsys.cnfgtr_fixed_page_btn_disable WHERE product_code = 'T19';
INSERT INTO confsys.cnfgtr_fixed_page_btn_disable VALUES ('T19', 'SAVE', 'NEW', 'NONE', NULL, 'PROPOSAL'),
    ('T19', 'SAVE', 'ENDT', 'EXT', 'E01', 'PROPOSAL');

-- G13 currencies (INR the base one) and rates
DELETE FROM confsys.cnfgtr_forex_currency_mstr WHERE txt_curr_sym IN ('INR', 'USD') OR num_curr_index = 0;
INSERT INTO confsys.cnfgtr_forex_currency_mstr VALUES (0, 'INR', 'Rs.', 'Indian Rupee'), (1, 'USD', '$', 'US Dollar');
DELETE FROM confsys.cnfgtr_forex_rate_mstr WHERE txt_curr_base_sym = 'INR';
INSERT INTO confsys.cnfgtr_forex_rate_mstr VALUES ('INR', 'USD', 0.012, 83.4567);
DELETE FROM confsys.cnfgtr_forex_rate_mstr_log WHERE txt_curr_base_sym = 'INR';
INSERT INTO confsys.cnfgtr_forex_rate_mstr_log VALUES ('INR', 'USD', 0.0125, 80, TIMESTAMP '2026-01-01 09:00:00'),
    ('INR', 'USD', 0.0118, 84.75, TIMESTAMP '2026-06-01 09:00:00');

-- G17 product message
DELETE FROM gen_message_structure WHERE num_message_id = 9170;
INSERT INTO gen_message_structure VALUES ('Limit', 'Amount [@%] over [@%]', 'ALERT', 'HIGH', 9170, 11, NULL, NULL, NULL);
