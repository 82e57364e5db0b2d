-- Rows for the GeneralServiceBL tests (loaded by TestDatabase as user ins).

DELETE FROM cnfgtr_user_mstr WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_user_mstr (userid, upassword) VALUES ('GSBL_TEST', 'Secret#1');
DELETE FROM cnfgtr_grp_user WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_grp_user VALUES ('UW_APPROVER', 'GSBL_TEST');
DELETE FROM ins.cnfgtr_udtype_mstr WHERE txt_udtype_code = 'F00006';
INSERT INTO ins.cnfgtr_udtype_mstr VALUES ('F00006', 2, DATE '2000-01-01', NULL);

-- The workflow tests: the small workflow definition (WF_DEMO, with its user WF_USER).
-- One loader at a time (the test projects run in parallel), in one transaction.
BEGIN;
SELECT pg_advisory_xact_lock(9001) AS wf_definition_lock \gset
\ir workflow-definition.sql
COMMIT;
DELETE FROM confsys.cnfgtr_priv_grp_prod_mop WHERE grpid = 'WF_GROUP';
INSERT INTO confsys.cnfgtr_priv_grp_prod_mop VALUES ('WF_GROUP', 'WFP01', 'NEW'), ('WF_GROUP', 'WFP01', 'ENDT');
-- Proposal 917001, and 31 issued proposals 9172001..9172031 of product WFP02 whose workflow
-- transaction WFLOV is complete.
DELETE FROM gen_prop_information_tab WHERE num_reference_number = 917001 OR num_reference_number BETWEEN 9172001 AND 9172031;
INSERT INTO gen_prop_information_tab (num_reference_number, dat_reference_date, txt_product_index, txt_customer_name, num_polciy_no, txt_policy_no_char, txt_active_flag, num_total_si, num_net_premium, num_service_tax, num_total_premium)
    VALUES (917001, DATE '2026-01-02', 'WFP01', 'A Customer', 0, 'POL/1', 'YES', 500000, 1000, 180, 1180);
INSERT INTO gen_prop_information_tab (num_reference_number, dat_reference_date, txt_product_index, txt_customer_name, num_polciy_no, txt_policy_no_char, txt_active_flag)
    SELECT 9172000 + n, DATE '2026-02-01', 'WFP02', 'Customer ' || n, n, 'POL/L' || n, 'YES' FROM generate_series(1, 31) n;
DELETE FROM cnfgtr_d_all_transactions WHERE trans_id = '917001' OR trans_id LIKE '9172___';
INSERT INTO cnfgtr_d_all_transactions (trans_id, status, active_flag) VALUES ('917001', 'UWA', 'A');
INSERT INTO cnfgtr_d_all_transactions (trans_id, status, active_flag) SELECT (9172000 + n)::text, 'ISSUED', 'A' FROM generate_series(1, 31) n;
DELETE FROM confsys.cnfgtr_propstat_mstr WHERE propstat_code = 'UWA';
INSERT INTO confsys.cnfgtr_propstat_mstr VALUES ('UWA', 'Underwriter approved');
DELETE FROM workflow_transaction WHERE txt_wf_trans_id = 'WFLOV';
INSERT INTO workflow_transaction (txt_workflow_id, txt_wf_trans_id, txt_workflow_complete) VALUES ('9001', 'WFLOV', 1);
DELETE FROM workflow_linkid_mapping WHERE txt_workflow_guid = 'WFLOV';
INSERT INTO workflow_linkid_mapping (txt_workflow_guid, txt_link_id, txt_link_id_state) SELECT 'WFLOV', (9172000 + n)::text, 9001 FROM generate_series(1, 31) n;

-- Fixed-page buttons
DELETE FROM confsys.cnfgtr_fixed_page_btn_disable WHERE product_code = 'T19';
INSERT INTO confsys.cnfgtr_fixed_page_btn_disable VALUES ('T19', 'SAVE', 'NEW', 'NONE', NULL, 'PROPOSAL'),
    ('T19', 'SAVE', 'ENDT', 'EXT', 'E01', 'PROPOSAL');

-- Currencies (INR the base one) and rates
DELETE FROM confsys.cnfgtr_forex_currency_mstr WHERE txt_curr_sym IN ('INR', 'USD') OR num_curr_index = 0;
INSERT INTO confsys.cnfgtr_forex_currency_mstr VALUES (0, 'INR', 'Rs.', 'Indian Rupee'), (1, 'USD', '$', 'US Dollar');
DELETE FROM confsys.cnfgtr_forex_rate_mstr WHERE txt_curr_base_sym = 'INR';
INSERT INTO confsys.cnfgtr_forex_rate_mstr VALUES ('INR', 'USD', 0.012, 83.4567);
DELETE FROM confsys.cnfgtr_forex_rate_mstr_log WHERE txt_curr_base_sym = 'INR';
INSERT INTO confsys.cnfgtr_forex_rate_mstr_log VALUES ('INR', 'USD', 0.0125, 80, TIMESTAMP '2026-01-01 09:00:00'),
    ('INR', 'USD', 0.0118, 84.75, TIMESTAMP '2026-06-01 09:00:00');

-- Product message
DELETE FROM gen_message_structure WHERE num_message_id = 9170;
INSERT INTO gen_message_structure VALUES ('Limit', 'Amount [@%] over [@%]', 'ALERT', 'HIGH', 9170, 11, NULL, NULL, NULL);

-- A motor proposal with its vehicle, cover note, office and premium parts
DELETE FROM confsys.cnfgtr_node_mstr WHERE nodeindx = 'N000706';
INSERT INTO confsys.cnfgtr_node_mstr VALUES ('N000706', 'PrivateCar', 'Private Car Package');
DELETE FROM ins.gen_prop_information_tab WHERE num_reference_number = 918001;
INSERT INTO ins.gen_prop_information_tab (num_reference_number, dat_reference_date, num_product_code, txt_product_index,
    num_polciy_no, txt_customer_id, txt_customer_name, txt_location_description, txt_covernote_gen_type,
    dat_policy_eff_fromdate, txt_policy_eff_fromhour, dat_policy_eff_todate, txt_branch_office_code, txt_quotation_number, num_net_premium)
VALUES (918001, DATE '2026-03-01', 706, 'N000706', 5501, 'C918', 'A. Kumar', '12 Park Road', 'AUTO',
    DATE '2026-03-02', '10:00', DATE '2027-03-01', '41', 'Q-918001', 2900);
DELETE FROM ins.customer_details WHERE customer_id = 'C918';
INSERT INTO ins.customer_details VALUES ('C918');
DELETE FROM ins.n000706_risk_header WHERE reference_num = 918001;
INSERT INTO ins.n000706_risk_header VALUES (918001, DATE '2026-03-01', 'A', 'Zone A', 'MH01AB1234', '1234', 'Mumbai',
    'Maruti', 'Swift', '2024', '5', '1200', 'ENG918', 'CHS918');
DELETE FROM ins.risk_headers WHERE reference_num = 918001;
INSERT INTO ins.risk_headers VALUES (918001, DATE '2026-03-01', '1197');
DELETE FROM ins.n000706_lov_view WHERE proposal_no = 918001;
INSERT INTO ins.n000706_lov_view VALUES (918001, DATE '2026-03-01', 'CN-918', NULL);
DELETE FROM ins.gen_covernote_leaf_details WHERE txt_covernote_no = 'CN-918';
INSERT INTO ins.gen_covernote_leaf_details VALUES ('CN-918');
DELETE FROM ins.genmst_tab_office WHERE num_office_cd = 41;
INSERT INTO ins.genmst_tab_office VALUES (41, 'Mumbai Fort');
DELETE FROM ins.n000706_si_breakup WHERE reference_num = 918001;
INSERT INTO ins.n000706_si_breakup VALUES (918001, DATE '2026-03-01', 300000, 10000, NULL, NULL, NULL, NULL);
DELETE FROM ins.n000706_premium_breakup WHERE reference_num = 918001;
INSERT INTO ins.n000706_premium_breakup VALUES (918001, DATE '2026-03-01', 2000, 1000, 150000, 100);
DELETE FROM ins.premium_calculation_cess WHERE reference_number = 918001;
INSERT INTO ins.premium_calculation_cess VALUES (918001, DATE '2026-03-01', 300, 6, 3);

-- Product T140000: Vehicle > Make (a list of values fed by Vehicle > VehicleType) and VehicleType
DELETE FROM confsys.cnfgtr_node_mstr WHERE nodeindx LIKE 'T14%';
INSERT INTO confsys.cnfgtr_node_mstr VALUES ('T140000', 'MotorT14', 'Motor T14'), ('T140001', 'Vehicle', 'Vehicle'),
    ('T140002', 'Make', 'Make'), ('T140003', 'VehicleType', 'Vehicle type');
DELETE FROM confsys.cnfgtr_node_map WHERE nodeindx LIKE 'T14%';
INSERT INTO confsys.cnfgtr_node_map VALUES ('T140000', NULL), ('T140001', 'T140000'), ('T140002', 'T140001'), ('T140003', 'T140001');
DELETE FROM confsys.cnfgtr_node_dtls WHERE nodeindx LIKE 'T14%';
INSERT INTO confsys.cnfgtr_node_dtls (nodeindx, propindx, nullallowed) VALUES ('T140002', 'T140002P01', 0), ('T140003', 'T140003P01', 1);
DELETE FROM confsys.cnfgtr_map_lov WHERE ctrlindx LIKE 'T14%';
INSERT INTO confsys.cnfgtr_map_lov VALUES ('T140002P01', 'L14MAKE');
DELETE FROM confsys.cnfgtr_lov_dtls WHERE lovindx = 'L14MAKE';
INSERT INTO confsys.cnfgtr_lov_dtls VALUES ('L14MAKE', 'S14MAKE');
DELETE FROM confsys.cnfgtr_sql_params WHERE sqlindx = 'S14MAKE';
INSERT INTO confsys.cnfgtr_sql_params VALUES ('S14MAKE', 1, 'pType'), ('S14MAKE', 2, 'pSearch');
DELETE FROM confsys.cnfgtr_sqlparams_prop_map WHERE sqlindx = 'S14MAKE';
INSERT INTO confsys.cnfgtr_sqlparams_prop_map VALUES ('S14MAKE', 1, 'T140003P01', 'T140002CTRLS');
DELETE FROM confsys.cnfgtr_lov_ret_ctrl_map WHERE lovindx = 'L14MAKE';
INSERT INTO confsys.cnfgtr_lov_ret_ctrl_map VALUES ('L14MAKE', 1, 'Make', 'T140002P01'), ('L14MAKE', 2, 'Code', 'T149999P01');

-- Recipients of mail and SMS (RecipientLookupTests; customer MS10_C1 also for the scheduled messages).
DELETE FROM confsys.cnfgtr_user_dtls WHERE userid LIKE 'MS10_%';
INSERT INTO confsys.cnfgtr_user_dtls VALUES ('MS10_U1', 'Asha', 'asha@insurer.test', 'MS10_E1'),
    ('MS10_U2', 'Ravi', 'ravi@broker.test', 'MS10_I1'), ('MS10_U3', 'Mina', 'mina@insurer.test', 'MS10_E3');
DELETE FROM cnfgtr_grp_user WHERE userid LIKE 'MS10_%';
INSERT INTO cnfgtr_grp_user VALUES ('MS10_APPROVER', 'MS10_U1'), ('MS10_APPROVER', 'MS10_U2'), ('MS10_CHECKER', 'MS10_U3');
DELETE FROM confsys.cnfgtr_grp_mstr WHERE grpname LIKE 'MS10_%';
INSERT INTO confsys.cnfgtr_grp_mstr VALUES ('MS10_APPROVER', 'MS10_APPROVER'), ('MS10_CHECKER', 'MS10_CHECKER');
DELETE FROM ins.genmst_employee WHERE num_employee_cd LIKE 'MS10_%';
INSERT INTO ins.genmst_employee VALUES ('MS10_E1', '9811100001'), ('MS10_E3', '9811100003');
DELETE FROM ins.genmst_intermediary WHERE txt_intermediary_cd LIKE 'MS10_%';
INSERT INTO ins.genmst_intermediary VALUES ('MS10_I1', '9811100002', 'ravi@broker.test');
DELETE FROM ins.gen_prop_information_tab WHERE num_reference_number = 910001;
INSERT INTO ins.gen_prop_information_tab (num_reference_number, txt_customer_id, txt_deal_id) VALUES (910001, 'MS10_C1', 'MS10_D1');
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

-- The GeneralService jobs (sign-in, checks, batch services, logging): what earlier runs left goes,
-- a batch user (active, valid today), and sections: GSBL_SECTION privileged to the group
-- UW_APPROVER, GSBL_DIRECT a direct product, GSBL_BARRED barred for the group, GSBL_OTHER
-- privileged to another group.
DELETE FROM ins.service_user_auth WHERE txt_user_id LIKE 'GSBL%';
DELETE FROM ins.cnfgtr_user_log WHERE userid LIKE 'GSBL%';
DELETE FROM ins.batch_service_auth WHERE txt_batch_id LIKE 'GSBL%';
DELETE FROM cnfgtr_user_mstr WHERE userid = 'GSBL_BATCHUSR';
INSERT INTO cnfgtr_user_mstr (userid, upassword, startdate, enddate, status)
    VALUES ('GSBL_BATCHUSR', NULL, DATE '2000-01-01', DATE '2999-12-31', 'Active');
DELETE FROM confsys.cnfgtr_node_mstr WHERE nodeindx BETWEEN '9101' AND '9104';
DELETE FROM confsys.cnfgtr_priv_grp WHERE priv_indx BETWEEN '9101' AND '9104';
DELETE FROM confsys.cnfgtr_mod_node_map WHERE nodeindx BETWEEN '9101' AND '9104';
DELETE FROM confsys.cnfgtr_dir_prod_map WHERE nodeindx BETWEEN '9101' AND '9104';
DELETE FROM confsys.cnfgtr_priv_grp_prod_mop WHERE prodindx BETWEEN '9101' AND '9104';
INSERT INTO confsys.cnfgtr_node_mstr (nodeindx, nodename) VALUES ('9101', 'GSBL_SECTION'), ('9102', 'GSBL_DIRECT'), ('9103', 'GSBL_BARRED'), ('9104', 'GSBL_OTHER');
INSERT INTO confsys.cnfgtr_priv_grp VALUES ('UW_APPROVER', '9101', 'P'), ('UW_APPROVER', '9102', 'P'), ('UW_APPROVER', '9103', 'P'), ('UW_MAKER', '9104', 'P');
INSERT INTO confsys.cnfgtr_mod_node_map (nodeindx, show_product) VALUES ('9101', 1), ('9102', 1), ('9103', 1), ('9104', 1);
INSERT INTO confsys.cnfgtr_dir_prod_map (nodeindx) VALUES ('9102');
INSERT INTO confsys.cnfgtr_priv_grp_prod_mop (grpid, prodindx) VALUES ('UW_APPROVER', '9103');
