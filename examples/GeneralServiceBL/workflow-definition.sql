-- A small workflow definition, as data: workflow WF_DEMO (process NEWPOLICY) with three states.
-- WFD_PROPOSAL opens WFD_APPROVAL and WFD_POLICY; WFD_APPROVAL opens WFD_POLICY; WFD_POLICY opens
-- only once WFD_APPROVAL is complete. Each state has one page. WF_USER works in group WF_GROUP;
-- group WF_APPROVERS is notified when a transaction reaches WFD_APPROVAL.
-- Loaded by the tests (through testdb.sql) and by the example; safe to load again. One statement
-- per line.
DELETE FROM confsys.workflow_master WHERE txt_workflow_id = '9001';
INSERT INTO confsys.workflow_master (txt_workflow_id, txt_workflow_name, txt_workflow_caption) VALUES ('9001', 'WF_DEMO', 'Demo workflow');
DELETE FROM confsys.workflow_process_master WHERE txt_process_id = '9001';
INSERT INTO confsys.workflow_process_master (txt_process_id, txt_process_name) VALUES ('9001', 'NEWPOLICY');
DELETE FROM confsys.workflow_state_master WHERE txt_state_id IN (9001, 9002, 9003);
INSERT INTO confsys.workflow_state_master (txt_state_id, txt_state_name, txt_state_display_name, txt_state_search_name, txt_start_comp_link_id, txt_thru_prod_config) VALUES (9001, 'WFD_PROPOSAL', 'Proposal', 'Proposal No', 9001, 1), (9002, 'WFD_APPROVAL', 'Approval', 'Approval No', 9002, 0), (9003, 'WFD_POLICY', 'Policy', 'Policy No', 9003, 0);
DELETE FROM confsys.workflow_state_disp_seq WHERE txt_workflow_id = '9001';
INSERT INTO confsys.workflow_state_disp_seq (txt_workflow_id, txt_state_id, txt_state_disp_seq) VALUES ('9001', 9001, 1), ('9001', 9002, 2), ('9001', 9003, 3);
DELETE FROM confsys.workflow_imd_state_dep_rule WHERE txt_workflow_id = '9001';
INSERT INTO confsys.workflow_imd_state_dep_rule (txt_workflow_id, txt_state_id, txt_enable_state_id) VALUES ('9001', 9001, 9002), ('9001', 9001, 9003), ('9001', 9002, 9003);
DELETE FROM confsys.workflow_state_dependency_rule WHERE txt_workflow_id = '9001';
INSERT INTO confsys.workflow_state_dependency_rule (txt_state_id, txt_state_dependency_id, txt_workflow_id) VALUES (9003, 9002, '9001');
DELETE FROM confsys.workflow_page_param_map WHERE txt_page_param_id IN ('9001', '9002', '9003');
INSERT INTO confsys.workflow_page_param_map (txt_page_param_id, txt_page_name, txt_param_name, txt_param_value, txt_dynamic_param_val) VALUES ('9001', 'Proposal.aspx', 'MODE', 'NEW', NULL), ('9002', 'Approval.aspx', 'PROPOSAL', NULL, 'Proposal No'), ('9003', 'Policy.aspx', 'PROPOSAL', NULL, 'Proposal No');
DELETE FROM confsys.workflow_state_page_map WHERE txt_state_id IN (9001, 9002, 9003);
INSERT INTO confsys.workflow_state_page_map (txt_state_id, txt_page_param_id) VALUES (9001, '9001'), (9002, '9002'), (9003, '9003');
DELETE FROM cnfgtr_grp_user WHERE userid = 'WF_USER';
INSERT INTO cnfgtr_grp_user (grpid, userid) VALUES ('WF_GROUP', 'WF_USER');
DELETE FROM confsys.workflow_notification_config WHERE txt_workflow_id = '9001';
INSERT INTO confsys.workflow_notification_config (txt_notifi_grp_id, txt_state_id, txt_workflow_id, txt_notifi_msg, txt_back_notif_reqd, txt_state_owner) VALUES ('WF_APPROVERS', 9002, '9001', 'Please approve', '0', 1);
DELETE FROM confsys.cnfgtr_grp_mstr WHERE grpid = 'WF_APPROVERS';
INSERT INTO confsys.cnfgtr_grp_mstr (grpid, grpname) VALUES ('WF_APPROVERS', 'WF_APPROVERS');
