-- Test rows for PaySlipServiceTests (loaded by WebHost as user ins): a user and reference id
-- PSTEST-REF with two receipts, of 5 March 2024 (deposited) and 10 April 2024 (not).
DELETE FROM cnfgtr_user_mstr WHERE userid = 'PSTEST';
DELETE FROM ins.acc_payment_addl_info WHERE num_instrument_id IN (990001, 990002);
DELETE FROM ins.acc_payment_entry WHERE num_instrument_id IN (990001, 990002);
INSERT INTO cnfgtr_user_mstr (userid, upassword) VALUES ('PSTEST', 'ps-secret');
INSERT INTO ins.acc_payment_entry (num_instrument_id, dat_instrument_rcvd_date, txt_payer_customer_id,
    txt_instrument_no, dat_instrument_date, num_instrument_amt, num_house_bank_branch_cd,
    txt_payment_mode_cd, num_deposit_office_cd, txt_status) VALUES
    (990001, '2024-03-05', 'CUST1', 'CHQ-1', '2024-03-05', 1500, 11, 'CHQ', 21, 'DEPOSITED'),
    (990002, '2024-04-10', 'CUST1', 'CHQ-2', '2024-04-10', 2500, 11, 'CHQ', 21, 'RECEIVED');
INSERT INTO ins.acc_payment_addl_info (num_instrument_id, num_payer_type, txt_payer_name,
    txt_information_3, txt_information_9, txt_information_20) VALUES
    (990001, 1, 'Payer One', 'HB-ACC-1', 'IMD1', 'PSTEST-REF'),
    (990002, 1, 'Payer One', 'HB-ACC-1', 'IMD1', 'PSTEST-REF');
