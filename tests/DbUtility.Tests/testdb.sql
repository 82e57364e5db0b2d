-- Test rows and routines for the DataObjectClass tests (loaded by TestDatabase as user ins).
DROP TABLE IF EXISTS ins.t_dbu_item CASCADE;
CREATE TABLE ins.t_dbu_item (id numeric, name varchar(50), created timestamp);
INSERT INTO ins.t_dbu_item VALUES (1, 'one', now()), (2, 'two', now()), (3, 'three', now());

CREATE OR REPLACE FUNCTION ins.t_dbu_outputs(p_id numeric, INOUT io_text varchar, OUT o_name varchar, OUT o_clob text, OUT o_none varchar)
LANGUAGE sql AS $$ SELECT io_text || '!', (SELECT name FROM ins.t_dbu_item WHERE id = p_id), repeat('x', 5000), NULL::varchar $$;

CREATE OR REPLACE FUNCTION ins.t_dbu_count(p_min numeric) RETURNS numeric
LANGUAGE sql AS $$ SELECT count(*)::numeric FROM ins.t_dbu_item WHERE id >= p_min $$;

CREATE OR REPLACE FUNCTION ins.t_dbu_items(p_min numeric DEFAULT 0) RETURNS SETOF ins.t_dbu_item
LANGUAGE sql AS $$ SELECT * FROM ins.t_dbu_item WHERE id >= p_min ORDER BY id $$;

CREATE OR REPLACE FUNCTION ins.t_dbu_cursor(p_min numeric, OUT o_cur refcursor)
LANGUAGE plpgsql AS $$ BEGIN OPEN o_cur FOR SELECT id, name FROM ins.t_dbu_item WHERE id >= p_min ORDER BY id; END $$;

-- DataAccessClass's workflow runtime: the WF_DEMO definition, and WF_DBU over two of its states,
-- where completing WFD_PROPOSAL also completes WFD_APPROVAL and WFD_APPROVAL notifies DBU_UW.
-- One loader at a time (the test projects run in parallel), in one transaction.
BEGIN;
SELECT pg_advisory_xact_lock(9001) AS wf_definition_lock \gset
\ir workflow-definition.sql
COMMIT;
DELETE FROM confsys.workflow_master WHERE txt_workflow_id = '9002';
INSERT INTO confsys.workflow_master (txt_workflow_id, txt_workflow_name) VALUES ('9002', 'WF_DBU');
DELETE FROM confsys.workflow_state_disp_seq WHERE txt_workflow_id = '9002';
INSERT INTO confsys.workflow_state_disp_seq (txt_workflow_id, txt_state_id, txt_state_disp_seq) VALUES ('9002', 9001, 1), ('9002', 9002, 2);
DELETE FROM confsys.workflow_comp_state_dep_rule WHERE txt_workflow_id = '9002';
INSERT INTO confsys.workflow_comp_state_dep_rule (txt_state_id, txt_comp_state_dep_id, txt_workflow_id, txt_on_complete) VALUES (9001, 9002, '9002', 0);
DELETE FROM confsys.workflow_notification_config WHERE txt_workflow_id = '9002';
INSERT INTO confsys.workflow_notification_config (txt_notifi_grp_id, txt_state_id, txt_workflow_id, txt_notifi_msg, txt_back_notif_reqd, txt_state_owner) VALUES ('DBU_UW', 9002, '9002', 'Please approve', '0', 1);
DELETE FROM confsys.cnfgtr_grp_mstr WHERE grpid LIKE 'DBU_%';
INSERT INTO confsys.cnfgtr_grp_mstr VALUES ('DBU_UW', 'DBU_UW'), ('DBU_SALES', 'DBU_SALES');
DELETE FROM cnfgtr_grp_user WHERE userid IN ('DBU_U1', 'DBU_U2');
INSERT INTO cnfgtr_grp_user VALUES ('DBU_SALES', 'DBU_U1'), ('DBU_UW', 'DBU_U2');
DELETE FROM cnfgtr_d_all_transactions WHERE trans_id IN ('916001', '916002');
INSERT INTO cnfgtr_d_all_transactions (trans_id, status, active_flag) VALUES ('916001', 'QUOTE', 'A'), ('916002', 'UWA', 'A');
DELETE FROM cnfgtr_tran_stat_hist WHERE transaction_id = '916003';
INSERT INTO cnfgtr_tran_stat_hist VALUES ('916003', '916001');
