-- The workflow configurator's tables (configuration in confsys, runtime in ins), as
-- DataAccessClass (001) and the workflow engine ConfiguratorWorkFlowBL (002) read and write them,
-- and the engine's database routines INS.WORKFLOW_STATE_RULE_PROCESSING,
-- INS.WORKFLOW_GET_URL_FOR_STATE, INS.WORKFLOW_ROLLBACK_HANDLER and UPDATE_WORKFLOW_MSG.
-- A state is a row of WORKFLOW_STATE_MASTER (ids are numbers: the code compares them with bare
-- numbers as well as quoted); TXT_START_COMP_LINK_ID names the start state of its
-- component, to which the dependency rules of a workflow (TXT_WORKFLOW_ID) are keyed. The runtime
-- tables key a transaction by its sequence id (WORKFLOW_TRANSACTION.TXT_WF_TRANS_ID, "W<n>").
SET ROLE confsys;

CREATE TABLE IF NOT EXISTS confsys.workflow_master (txt_workflow_id varchar(50), txt_workflow_name varchar(200),
    txt_workflow_caption varchar(200), num_insert_trans_id numeric, dat_insert_date timestamp,
    num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_process_master (txt_process_id varchar(50), txt_process_name varchar(200),
    num_insert_trans_id numeric, dat_insert_date timestamp, num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_state_master (txt_state_id numeric, txt_state_name varchar(200),
    txt_state_display_name varchar(200), txt_state_search_name varchar(200), txt_start_comp_link_id numeric,
    txt_thru_prod_config numeric DEFAULT 0, num_insert_trans_id numeric, dat_insert_date timestamp,
    num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_state_disp_seq (txt_workflow_id varchar(50), txt_state_id numeric,
    txt_state_disp_seq numeric, num_insert_trans_id numeric, dat_insert_date timestamp);
-- Which states a state opens (TXT_ENABLE_STATE_ID), which must be complete before it opens
-- (TXT_STATE_DEPENDENCY_ID), which complete with it, and which a rejection sends back to.
CREATE TABLE IF NOT EXISTS confsys.workflow_imd_state_dep_rule (txt_workflow_id varchar(50), txt_state_id numeric,
    txt_enable_state_id numeric, num_insert_trans_id numeric, dat_insert_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_state_dependency_rule (txt_state_id numeric, txt_state_dependency_id numeric,
    txt_workflow_id varchar(50), num_insert_trans_id numeric, dat_insert_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_comp_state_dep_rule (txt_state_id numeric, txt_comp_state_dep_id numeric,
    txt_workflow_id varchar(50), txt_on_complete numeric, num_insert_trans_id numeric, dat_insert_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_app_rej_stat_dep_rule (txt_state_id numeric, txt_app_rej_stat_dep_id numeric,
    txt_workflow_id varchar(50), num_insert_trans_id numeric, dat_insert_date timestamp);
-- A state's page: page parameter rows (page name, parameter, fixed value or the search name of
-- the state whose link id is the value) mapped to the state, for every workflow or for one.
CREATE TABLE IF NOT EXISTS confsys.workflow_page_param_map (txt_page_param_id varchar(50), txt_page_name varchar(500),
    txt_param_name varchar(200), txt_param_value varchar(500), txt_dynamic_param_val varchar(500),
    txt_is_silverlight numeric DEFAULT 0, num_insert_trans_id numeric, dat_insert_date timestamp,
    num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_state_page_map (txt_state_id numeric, txt_page_param_id varchar(50),
    txt_workflow_comp_id varchar(50), num_insert_trans_id numeric, dat_insert_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_wf_state_page_map (txt_workflow_id varchar(50), txt_state_id numeric,
    txt_page_param_id varchar(50), txt_workflow_comp_id varchar(50), num_insert_trans_id numeric, dat_insert_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_notification_config (txt_notifi_grp_id varchar(1000), txt_state_id numeric,
    txt_workflow_id varchar(50), txt_notifi_msg varchar(2000), txt_email_msg varchar(2000), txt_sms_msg varchar(2000),
    txt_back_notif_reqd varchar(10), txt_state_owner numeric, num_insert_trans_id numeric, dat_insert_date timestamp,
    num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_state_notification (txt_workflow_id varchar(50), txt_state_id numeric,
    num_mailsms numeric, num_oncomplete numeric, num_onrepeate numeric, num_is_customer numeric, txt_to_mailid varchar(2000),
    txt_message_body varchar(4000), txt_subject varchar(500), txt_attachment_doc varchar(500), txt_message_mode varchar(50),
    num_insert_trans_id numeric, dat_insert_date timestamp, num_modify_trans_id numeric, dat_modify_date timestamp);
-- NUM_MULTIPLE_PARENT 1: the group's pending requests escalate to its parents (db/610).
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_grp_mstr (grpid varchar(50), grpname varchar(200), num_multiple_parent numeric);

RESET ROLE;
-- Reached unqualified by the code (Oracle's public synonyms).
CREATE OR REPLACE VIEW public.workflow_state_master AS SELECT * FROM confsys.workflow_state_master;
GRANT ALL ON public.workflow_state_master TO ins, reins, confsys;

SET ROLE ins;

CREATE SEQUENCE IF NOT EXISTS ins.seq_workflow;

-- One row per transaction: TXT_WORKFLOW_GUID is the GUID it was begun with, TXT_WF_TRANS_ID the
-- id the callers carry.
CREATE TABLE IF NOT EXISTS ins.workflow_transaction (txt_workflow_id varchar(50), txt_workflow_guid varchar(50),
    txt_wf_trans_id varchar(50), txt_user_id varchar(50), user_group_name varchar(50), txt_lob_id varchar(50),
    txt_processflow_id varchar(50), txt_page_action varchar(200), txt_assembly_version varchar(50),
    txt_assembly_manifest_version varchar(50), dat_assembly_datetime timestamp, txt_workflow_complete numeric DEFAULT 0,
    txt_is_quote numeric DEFAULT 0, txt_wf_msg text, txt_error_message varchar(4000), txt_rollback_message varchar(4000),
    num_insert_trans_id numeric, dat_insert_date timestamp, num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS ins.workflow_linkid_mapping (txt_workflow_guid varchar(50), txt_link_id varchar(50),
    txt_link_id_state numeric, txt_other_state_info varchar(200), txt_other_info varchar(50),
    num_insert_trans_id numeric, dat_insert_date timestamp, num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS ins.workflow_state_transition (txt_workflow_guid varchar(50), txt_current_state_id numeric,
    num_insert_trans_id numeric, dat_insert_date timestamp, num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS ins.workflow_state_transition_dtls (txt_workflow_guid varchar(50), txt_visited_state_id numeric,
    txt_is_repete_state varchar(1), num_insert_trans_id numeric, dat_insert_date timestamp,
    num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS ins.workflow_completed_state (txt_workflow_guid varchar(50), txt_completed_state_id numeric,
    txt_completed_thru_logic varchar(1), num_insert_trans_id numeric, dat_insert_date timestamp);
CREATE TABLE IF NOT EXISTS ins.workflow_trans_log (txt_wf_trans_id varchar(50), txt_user_id varchar(50), txt_state_id numeric,
    txt_assembly_version varchar(50), txt_assembly_manifest_version varchar(50), dat_assembly_datetime timestamp,
    txt_rollback_message varchar(4000), txt_error_message varchar(4000), txt_lob_id varchar(50), txt_processflow_id varchar(50),
    user_group_name varchar(50), num_insert_trans_id numeric, dat_insert_date timestamp, num_modify_trans_id numeric,
    dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS ins.workflow_notification_trans (txt_workflow_guid varchar(50), txt_state_id numeric,
    txt_notif_from_grp varchar(50), txt_notif_to_grp varchar(50), txtlob_id varchar(50), txt_process_id varchar(50),
    txt_notifi_status varchar(20), txt_notifi_comment varchar(2000), txt_workflow_caption varchar(200),
    num_email_send numeric DEFAULT 0, num_sms_send numeric DEFAULT 0,
    dt_notification_date timestamp, num_office_cd numeric, txt_office varchar(200), num_insert_trans_id numeric,
    dat_insert_date timestamp, num_modify_trans_id numeric, dat_modify_date timestamp);

-- cfValidateState: '1' when every state that STATE_ID (a state name) depends on in the workflow
-- is complete in transaction TRANSNO, else '0'.
CREATE OR REPLACE FUNCTION ins.workflow_state_rule_processing(transno varchar, state_id varchar, workflow_name varchar,
    OUT dependent_state varchar) LANGUAGE plpgsql AS $$
BEGIN
    SELECT CASE WHEN count(*) = 0 THEN '1' ELSE '0' END INTO dependent_state
      FROM confsys.workflow_state_dependency_rule r
      JOIN confsys.workflow_master w ON w.txt_workflow_id = r.txt_workflow_id AND w.txt_workflow_name = workflow_name
     WHERE r.txt_state_id IN (SELECT s.txt_start_comp_link_id FROM confsys.workflow_state_master s
                               WHERE s.txt_state_name = state_id)
       AND NOT EXISTS (SELECT 1 FROM ins.workflow_completed_state c
                        WHERE c.txt_workflow_guid = transno AND c.txt_completed_state_id = r.txt_state_dependency_id);
END $$;

-- cfGetPageURL: the state's page with its parameters, "Page.aspx?NAME=value&...", from the
-- workflow's own page map or else the state's; a dynamic parameter takes the link id that the
-- transaction mapped to the state of that search name; a row without a parameter name adds no item.
-- A state with no page gives an Error= item.
CREATE OR REPLACE FUNCTION ins.workflow_get_url_for_state(workflow_name varchar, state_name varchar, workflow_guid varchar,
    OUT state_url varchar) LANGUAGE plpgsql AS $$
DECLARE
    v_state numeric;
    v_page varchar;
    v_params varchar;
BEGIN
    SELECT s.txt_state_id INTO v_state FROM confsys.workflow_state_master s WHERE s.txt_state_name = state_name;
    WITH params AS (
    SELECT p.txt_page_param_id::numeric AS n, p.txt_page_name AS page,
           CASE WHEN p.txt_param_name <> '' THEN p.txt_param_name || '=' || coalesce(p.txt_param_value,
               (SELECT max(m.txt_link_id) FROM ins.workflow_linkid_mapping m
                  JOIN confsys.workflow_state_master s ON s.txt_state_id = m.txt_link_id_state
                 WHERE m.txt_workflow_guid = workflow_guid AND s.txt_state_search_name = p.txt_dynamic_param_val), '') END AS item
      FROM confsys.workflow_page_param_map p
     WHERE p.txt_page_param_id IN (
           SELECT x.txt_page_param_id FROM confsys.workflow_wf_state_page_map x
             JOIN confsys.workflow_master w ON w.txt_workflow_id = x.txt_workflow_id AND w.txt_workflow_name = workflow_name
            WHERE x.txt_state_id = v_state
           UNION ALL
           SELECT y.txt_page_param_id FROM confsys.workflow_state_page_map y
            WHERE y.txt_state_id = v_state AND NOT EXISTS (
                  SELECT 1 FROM confsys.workflow_wf_state_page_map x
                    JOIN confsys.workflow_master w ON w.txt_workflow_id = x.txt_workflow_id AND w.txt_workflow_name = workflow_name
                   WHERE x.txt_state_id = v_state AND x.txt_page_param_id IS NOT NULL)))
    SELECT min(page), string_agg(item, '&' ORDER BY n) INTO v_page, v_params FROM params;
    IF v_page IS NULL THEN
        state_url := '?Error=No page for state ' || coalesce(state_name, '');
    ELSE
        state_url := v_page || CASE WHEN v_params IS NULL THEN '' ELSE '?' || v_params END;
    END IF;
END $$;

-- RollbackWorkFlowTransaction: called after the engine has rolled back the failed step's own
-- database transaction, which undoes all the step recorded; what earlier steps committed stays.
-- ERRTXT 'NA' on success, else why not.
CREATE OR REPLACE FUNCTION ins.workflow_rollback_handler(wftransactionid varchar, wfstatename varchar, wfstatetype varchar,
    statelinkiddata varchar, stateotherinfo varchar, userid varchar, userrole varchar, OUT errtxt varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM ins.workflow_transaction WHERE txt_wf_trans_id = wftransactionid) THEN
        errtxt := 'Workflow transaction ' || coalesce(wftransactionid, '') || ' not found';
        RETURN;
    END IF;
    errtxt := 'NA';
END $$;

-- csUpdateWFMessage: stores the workflow message of a transaction.
CREATE OR REPLACE FUNCTION ins.update_workflow_msg(i_wrkflw_id varchar, i_msg text) RETURNS void LANGUAGE sql AS $$
    UPDATE ins.workflow_transaction SET txt_wf_msg = i_msg, dat_modify_date = localtimestamp(0)
     WHERE txt_wf_trans_id = i_wrkflw_id $$;

RESET ROLE;
