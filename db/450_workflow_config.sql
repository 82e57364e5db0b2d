-- The workflow configurator's own tables beyond those of db/400 (components, additional search
-- names, group/LOB/process maps), as DataAccessClass (001) reads and writes them. Ids made as
-- MAX+1 are numbers stored as the code quotes them; sequences where the code asks for NEXTVAL.
SET ROLE confsys;

CREATE SEQUENCE IF NOT EXISTS confsys.seq_other_link_index;
-- Further search names of a state (beyond WORKFLOW_STATE_MASTER.TXT_STATE_SEARCH_NAME).
CREATE TABLE IF NOT EXISTS confsys.workflow_state_other_link (link_id numeric, txt_state_id numeric,
    txt_state_search_name varchar(200), dat_insert_date timestamp);
-- The component (assembly, class, method) a state runs, mapped to it as its pages are.
CREATE TABLE IF NOT EXISTS confsys.workflow_component (txt_workflow_comp_id varchar(50), txt_component_name varchar(500),
    txt_comp_method_name varchar(200), txt_component_path varchar(1000));
-- Which workflow a user group runs for a LOB and process (TXT_MAP_ID), and the Silverlight pages
-- of a map by product.
CREATE TABLE IF NOT EXISTS confsys.workflow_lob_grp_workflow_map (txt_map_id numeric, txt_grp_id varchar(50),
    txtlob_id varchar(50), txt_process_id varchar(50), txt_workflow_id varchar(50), num_is_silverlight numeric DEFAULT 0,
    num_insert_trans_id numeric, dat_insert_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.wf_silverlight_workflow_map (txt_map_id varchar(50), txt_silverlight_url varchar(1000),
    num_product_code numeric);

-- Special dependency rules: a state disables another (TXT_DISBL_STATE_DEP_ID) when a parameter
-- compares so with a value; a mapping joins two rules (TXT_DEPENDENT_ID1/2) with an operator.
CREATE SEQUENCE IF NOT EXISTS confsys.seq_workflow_special_dep_rule;
CREATE SEQUENCE IF NOT EXISTS confsys.seq_workflow_special_rule_map;
CREATE TABLE IF NOT EXISTS confsys.workflow_special_dep_rule (special_dep_rule_id numeric, txt_state_id numeric,
    txt_disbl_state_dep_id numeric, txt_workflow_id varchar(50), txt_on_completed varchar(1), txt_param_name varchar(200),
    txt_operator varchar(20), txt_param_value varchar(500), txt_datatype varchar(50), txt_disbl_permanently varchar(1),
    num_insert_trans_id numeric, dat_insert_date timestamp, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_special_rule_mapping (txt_mapping_id numeric, txt_dependent_id1 numeric,
    txt_dependent_id2 numeric, txt_operator varchar(20), txt_mapping_display_msg varchar(2000), dat_insert_date timestamp);

RESET ROLE;
CREATE OR REPLACE VIEW public.workflow_master AS SELECT * FROM confsys.workflow_master;
GRANT ALL ON public.workflow_master TO ins, reins, confsys;
CREATE OR REPLACE VIEW public.workflow_special_dep_rule AS SELECT * FROM confsys.workflow_special_dep_rule;
GRANT ALL ON public.workflow_special_dep_rule TO ins, reins, confsys;
CREATE OR REPLACE VIEW public.workflow_lob_grp_workflow_map AS SELECT * FROM confsys.workflow_lob_grp_workflow_map;
GRANT ALL ON public.workflow_lob_grp_workflow_map TO ins, reins, confsys;

SET ROLE ins;
CREATE SEQUENCE IF NOT EXISTS ins.seq_link_id_mapping;
-- The link ids a transaction gave a state's additional search names (TXT_LINK_ID_CONFIG is the
-- WORKFLOW_STATE_OTHER_LINK row).
CREATE TABLE IF NOT EXISTS ins.workflow_linkid_mapping_other (row_id numeric, txt_workflow_guid varchar(50),
    txt_link_id varchar(50), txt_link_id_state numeric, txt_other_state_info varchar(200), txt_link_id_config numeric,
    num_insert_trans_id numeric, dat_insert_date timestamp, num_modify_trans_id numeric, dat_modify_date timestamp);
-- The states a transaction's special rules disabled.
CREATE TABLE IF NOT EXISTS ins.workflow_spcl_dep_rule_trans (txt_workflow_guid varchar(50), txt_state_id numeric,
    txt_disbl_state_dep_id numeric, txt_disbl_permanently varchar(1), num_insert_trans_id numeric);
RESET ROLE;

-- The product configurator's reference data that the workflow designer lists: LOB directories
-- (CONFSYS.CNFGTR_DIR_MSTR, db/410) of module M000004, their sub-directories and products, product
-- properties (CNFGTR_NODE_DTLS: PROP_ID 36 multi-block, 37 parent product, 45 package), a
-- product's first form, the underwriting product code of a product index, and the products a
-- LOB's process leaves out. Reached unqualified through views in public, as Oracle's synonyms.
-- The node tables are in db/230, the module and directory maps of products in db/100, the
-- product's general parameters in db/530.
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_dir_map (dirindx varchar(50), parentindx varchar(50));
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_trans_prod_map (trnno varchar(50), nodeindx varchar(50));
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_frm_seq (trnno varchar(50), frmslno numeric, frmindx varchar(50));
CREATE TABLE IF NOT EXISTS confsys.workflow_lob_prod_exclusion (txtlob_id varchar(50), nodeindx varchar(50),
    txt_process_id varchar(50));
RESET ROLE;
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.uw_index_code_map (prodindex varchar(50), prodcode varchar(10));
RESET ROLE;
CREATE OR REPLACE VIEW public.cnfgtr_mod_node_map AS SELECT * FROM confsys.cnfgtr_mod_node_map;
CREATE OR REPLACE VIEW public.cnfgtr_dir_map AS SELECT * FROM confsys.cnfgtr_dir_map;
CREATE OR REPLACE VIEW public.cnfgtr_trans_prod_map AS SELECT * FROM confsys.cnfgtr_trans_prod_map;
CREATE OR REPLACE VIEW public.cnfgtr_frm_seq AS SELECT * FROM confsys.cnfgtr_frm_seq;
CREATE OR REPLACE VIEW public.cnfgtr_dir_mstr AS SELECT * FROM confsys.cnfgtr_dir_mstr;
GRANT ALL ON public.cnfgtr_mod_node_map, public.cnfgtr_dir_map, public.cnfgtr_trans_prod_map, public.cnfgtr_frm_seq,
    public.cnfgtr_dir_mstr TO ins, reins, confsys;

-- A LOB's approval condition, a state's approval requests kept open (1) or suppressed (0) per
-- workflow, and which roles see only their own transactions (or, for an intermediary with
-- NUM_CAN_PARENT_VIEW_TRANS, also those of its child intermediaries' users).
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.workflow_appr_cond (txt_dir_indx varchar(50), txt_appr_cond varchar(4000),
    num_insert_trans_id numeric, dat_insert_date timestamp, num_modify_trans_id numeric, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.workflow_approval_open_state (txt_workflow_id varchar(50), txt_state_id numeric,
    num_aprv_open_suppress_state numeric, num_insert_trans_id numeric, num_modify_trans_id numeric,
    dat_insert_date timestamp, dat_modify_date timestamp);
CREATE TABLE IF NOT EXISTS confsys.wf_rolebased_trans_restriction (txt_workflow_role varchar(50),
    num_is_restricted_trans numeric, num_can_parent_view_trans numeric);
RESET ROLE;
CREATE OR REPLACE VIEW public.wf_rolebased_trans_restriction AS SELECT * FROM confsys.wf_rolebased_trans_restriction;
CREATE OR REPLACE VIEW public.cnfgtr_user_dtls AS SELECT * FROM confsys.cnfgtr_user_dtls;
GRANT ALL ON public.wf_rolebased_trans_restriction, public.cnfgtr_user_dtls TO ins, reins, confsys;

-- What the proposal, policy, claim and deal lookups read besides the proposal tables of db/240,
-- db/545 and db/410, the parameters of db/220 and the deals, employees and intermediaries of db/151:
-- the statuses a mode of operation works on, claims and their details,
-- a proposal's clauses and conditions (saved from their temp copies), deals with their
-- intermediaries, sub-users, verticals, employees and offices. Codes the code quotes are text.
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.cnfgtr_modeoper_status (txt_product_code varchar(10), txt_modeoperation varchar(50),
    txt_status varchar(20));
CREATE TABLE IF NOT EXISTS ins.distribution_channel_tab (num_reference_number varchar(50), dat_reference_date timestamp,
    txt_intermediary_code varchar(20));
CREATE TABLE IF NOT EXISTS ins.claim_info (num_claim_no numeric, num_update_no numeric, txt_policy_no_char varchar(50),
    num_net_loss numeric);
CREATE TABLE IF NOT EXISTS ins.claim_info_details (num_claim_no numeric, num_update_no numeric, num_claimed_amount numeric);
CREATE TABLE IF NOT EXISTS ins.clause_details_tab (num_reference_number varchar(50), dat_reference_date timestamp,
    txt_clause_code varchar(50), txt_clause_desc varchar(4000));
CREATE TABLE IF NOT EXISTS ins.clause_details_temp (num_reference_number varchar(50), dat_reference_date timestamp,
    txt_clause_code varchar(50), txt_clause_desc varchar(4000));
CREATE TABLE IF NOT EXISTS ins.condition_details_tab (num_reference_number varchar(50), dat_reference_date timestamp,
    txt_condition_code varchar(50), txt_condition_desc varchar(4000));
CREATE TABLE IF NOT EXISTS ins.condition_details_temp (num_reference_number varchar(50), dat_reference_date timestamp,
    txt_condition_code varchar(50), txt_condition_desc varchar(4000));
-- A child intermediary (or sub-user) working on a parent intermediary's deal.
CREATE TABLE IF NOT EXISTS ins.gen_intr_user_deal_map (txt_intermediary_cd varchar(20), txt_child_intermediary_cd varchar(20),
    txt_deal_id varchar(30));
CREATE TABLE IF NOT EXISTS ins.gen_intermediary_cust_map (txt_intermediary_cd varchar(20), txt_customer_cd varchar(20));
CREATE TABLE IF NOT EXISTS ins.genmst_vertical (num_vertical_cd numeric, txt_full_vertical_desc varchar(200));
CREATE TABLE IF NOT EXISTS ins.genmst_office (num_office_cd numeric, txt_office varchar(200), txt_office_type varchar(50));
RESET ROLE;

-- getWorkflowApprovalStatus: 1 when the approval request of proposal I_PROPOSALID that group
-- I_GRPID held (raised to it or forwarded to it) was approved by user I_USERID as "approved and
-- modify", else 0.
SET ROLE ins;
CREATE OR REPLACE FUNCTION ins.cnfgtr_isapprovedandmodify(i_grpid varchar, i_userid varchar, i_proposalid numeric)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (
        SELECT 1 FROM ins.cnfgtr_request r
         WHERE r.trans_no = i_proposalid::text AND r.request_status = 'A' AND r.isapprovedandmodify = 'Y'
           AND i_grpid IN (r.grpid, r.forwardedgprid) AND r.approveduserid = i_userid) THEN 1 ELSE 0 END::numeric $$;
RESET ROLE;
