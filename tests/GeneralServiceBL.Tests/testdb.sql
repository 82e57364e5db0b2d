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
-- G12: proposal WFPROP1, and 31 issued proposals WFL01..WFL31 of product WFP02 whose workflow
-- transaction WFLOV is complete.
DELETE FROM gen_prop_information_tab WHERE num_reference_number = 'WFPROP1' OR num_reference_number LIKE 'WFL__';
INSERT INTO gen_prop_information_tab (num_reference_number, dat_reference_date, txt_product_index, txt_customer_name, num_polciy_no, txt_policy_no_char, txt_active_flag, num_total_si, num_net_premium, num_service_tax, num_total_premium)
    VALUES ('WFPROP1', DATE '2026-01-02', 'WFP01', 'A Customer', 0, 'POL/1', 'YES', 500000, 1000, 180, 1180);
INSERT INTO gen_prop_information_tab (num_reference_number, dat_reference_date, txt_product_index, txt_customer_name, num_polciy_no, txt_policy_no_char, txt_active_flag)
    SELECT 'WFL' || lpad(n::text, 2, '0'), DATE '2026-02-01', 'WFP02', 'Customer ' || n, n, 'POL/L' || n, 'YES' FROM generate_series(1, 31) n;
DELETE FROM cnfgtr_d_all_transactions WHERE trans_id = 'WFPROP1' OR trans_id LIKE 'WFL__';
INSERT INTO cnfgtr_d_all_transactions VALUES ('WFPROP1', 'UWA', 'A');
INSERT INTO cnfgtr_d_all_transactions SELECT 'WFL' || lpad(n::text, 2, '0'), 'ISSUED', 'A' FROM generate_series(1, 31) n;
DELETE FROM confsys.cnfgtr_propstat_mstr WHERE propstat_code = 'UWA';
INSERT INTO confsys.cnfgtr_propstat_mstr VALUES ('UWA', 'Underwriter approved');
DELETE FROM workflow_transaction WHERE txt_wf_trans_id = 'WFLOV';
INSERT INTO workflow_transaction (txt_workflow_id, txt_wf_trans_id, txt_workflow_complete) VALUES ('9001', 'WFLOV', 1);
DELETE FROM workflow_linkid_mapping WHERE txt_workflow_guid = 'WFLOV';
INSERT INTO workflow_linkid_mapping (txt_workflow_guid, txt_link_id, txt_link_id_state) SELECT 'WFLOV', 'WFL' || lpad(n::text, 2, '0'), 9001 FROM generate_series(1, 31) n;
