-- Rows for the GeneralServiceBL tests (loaded by TestDatabase as user ins).

DELETE FROM cnfgtr_user_mstr WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_user_mstr (userid, upassword) VALUES ('GSBL_TEST', 'Secret#1');
DELETE FROM cnfgtr_grp_user WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_grp_user VALUES ('UW_APPROVER', 'GSBL_TEST');
DELETE FROM ins.cnfgtr_udtype_mstr WHERE txt_udtype_code = 'F00006';
INSERT INTO ins.cnfgtr_udtype_mstr VALUES ('F00006', 2, DATE '2000-01-01', NULL);

-- Recipients of mail and SMS (RecipientLookupTests; customer MS10_C1 also for the scheduled messages).
DELETE FROM confsys.cnfgtr_user_dtls WHERE userid LIKE 'MS10_%';
INSERT INTO confsys.cnfgtr_user_dtls VALUES ('MS10_U1', 'Asha', 'asha@insurer.test', 'MS10_E1'),
    ('MS10_U2', 'Ravi', 'ravi@broker.test', 'MS10_I1'), ('MS10_U3', 'Mina', 'mina@insurer.test', 'MS10_E3');
DELETE FROM cnfgtr_grp_user WHERE userid LIKE 'MS10_%';
INSERT INTO cnfgtr_grp_user VALUES ('MS10_APPROVER', 'MS10_U1'), ('MS10_APPROVER', 'MS10_U2'), ('MS10_CHECKER', 'MS10_U3');
DELETE FROM confsys.cnfgtr_grp_mstr WHERE grpname LIKE 'MS10_%';
INSERT INTO confsys.cnfgtr_grp_mstr VALUES ('MS10_APPROVER'), ('MS10_CHECKER');
DELETE FROM ins.genmst_employee WHERE num_employee_cd LIKE 'MS10_%';
INSERT INTO ins.genmst_employee VALUES ('MS10_E1', '9811100001'), ('MS10_E3', '9811100003');
DELETE FROM ins.genmst_intermediary WHERE txt_intermediary_cd LIKE 'MS10_%';
INSERT INTO ins.genmst_intermediary VALUES ('MS10_I1', '9811100002', 'ravi@broker.test');
DELETE FROM ins.gen_prop_information_tab WHERE num_reference_number LIKE 'MS10_%';
INSERT INTO ins.gen_prop_information_tab VALUES ('MS10_P1', 'MS10_C1', 'MS10_D1');
DELETE FROM ins.gen_deal_details WHERE txt_deal_id LIKE 'MS10_%';
INSERT INTO ins.gen_deal_details VALUES ('MS10_D1', 'MS10_I1');
DELETE FROM ins.genmst_customer WHERE txt_customer_cd LIKE 'MS10_%';
INSERT INTO ins.genmst_customer VALUES ('MS10_C1', DATE '1980-01-01', '9822200001', 'cust@client.test');

-- Scheduled messages (ScheduledMessageTests): the birthday message, two custom daily messages
-- (one by mail, one by SMS) last sent at yesterday's start, a customer whose birthday is today, and two of
-- the customers that cfGetAllCustomerDetails names.
DELETE FROM ins.email_sms_message WHERE txt_message_type IN ('B', 'C');
INSERT INTO ins.email_sms_message VALUES
    ('B', 'Happy birthday', 'Many happy returns MS10', '<p>Card MS10</p>', 'Y', 'Y', NULL, NULL),
    ('C', 'Renewal reminder', 'Renew your policy MS10', '<p>Renewal MS10</p>', 'N', 'Y', 'D', date_trunc('day', localtimestamp) - interval '1 day'),
    ('C', 'Renewal SMS', 'Renew by SMS MS10', NULL, 'Y', 'N', 'D', date_trunc('day', localtimestamp) - interval '1 day');
DELETE FROM ins.genmst_customer WHERE txt_customer_cd IN ('MS10_C2', '100271440454', '100327554964', '101628143900');
INSERT INTO ins.genmst_customer VALUES
    ('MS10_C2', date_trunc('day', localtimestamp) - interval '30 years', '9822200002', 'born.today@client.test'),
    ('100271440454', DATE '1975-03-03', '9822200003', 'custom.one@client.test'),
    ('100327554964', DATE '1976-04-04', '9822200004', 'custom.two@client.test');
