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
-- confsys.cnfgtr_node_mstr and ins.cnfgtr_product_general_params are as in db/530 of the
-- dbutil lookups (same definitions).
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_node_mstr (
    nodeindx varchar(50) PRIMARY KEY,
    nodename varchar(200),
    nodecap  varchar(500)
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_mod_node_map (modindx varchar(20), nodeindx varchar(50), show_product numeric);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_dir_map (dirindx varchar(50), parentindx varchar(50));
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_dir_prod_map (dirindx varchar(50), nodeindx varchar(50));
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_node_dtls (nodeindx varchar(50), prop_id numeric, defval varchar(4000));
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_trans_prod_map (trnno varchar(50), nodeindx varchar(50));
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_frm_seq (trnno varchar(50), frmslno numeric, frmindx varchar(50));
CREATE TABLE IF NOT EXISTS confsys.workflow_lob_prod_exclusion (txtlob_id varchar(50), nodeindx varchar(50),
    txt_process_id varchar(50));
RESET ROLE;
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.uw_index_code_map (prodindex varchar(50), prodcode varchar(10));
CREATE TABLE IF NOT EXISTS ins.cnfgtr_product_general_params (
    txt_product_code varchar(10),
    txt_param_key    varchar(100),
    txt_param_value  varchar(4000),
    num_applicable   numeric
);
RESET ROLE;
CREATE OR REPLACE VIEW public.cnfgtr_node_mstr AS SELECT * FROM confsys.cnfgtr_node_mstr;
CREATE OR REPLACE VIEW public.cnfgtr_mod_node_map AS SELECT * FROM confsys.cnfgtr_mod_node_map;
CREATE OR REPLACE VIEW public.cnfgtr_dir_map AS SELECT * FROM confsys.cnfgtr_dir_map;
CREATE OR REPLACE VIEW public.cnfgtr_dir_prod_map AS SELECT * FROM confsys.cnfgtr_dir_prod_map;
CREATE OR REPLACE VIEW public.cnfgtr_node_dtls AS SELECT * FROM confsys.cnfgtr_node_dtls;
CREATE OR REPLACE VIEW public.cnfgtr_trans_prod_map AS SELECT * FROM confsys.cnfgtr_trans_prod_map;
CREATE OR REPLACE VIEW public.cnfgtr_frm_seq AS SELECT * FROM confsys.cnfgtr_frm_seq;
CREATE OR REPLACE VIEW public.cnfgtr_dir_mstr AS SELECT * FROM confsys.cnfgtr_dir_mstr;
CREATE OR REPLACE VIEW public.cnfgtr_priv_grp_prod_mop AS SELECT * FROM confsys.cnfgtr_priv_grp_prod_mop;
GRANT ALL ON public.cnfgtr_node_mstr, public.cnfgtr_mod_node_map, public.cnfgtr_dir_map, public.cnfgtr_dir_prod_map,
    public.cnfgtr_node_dtls, public.cnfgtr_trans_prod_map, public.cnfgtr_frm_seq, public.cnfgtr_dir_mstr,
    public.cnfgtr_priv_grp_prod_mop TO ins, reins, confsys;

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
-- A user's category (INTERMEDIARY, ...) and code.
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_user_dtls (userid varchar(50), category varchar(50), code varchar(50));
RESET ROLE;
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.genmst_intermediary (txt_intermediary_cd varchar(50), txt_parent_intermediary_cd varchar(50));
RESET ROLE;
CREATE OR REPLACE VIEW public.wf_rolebased_trans_restriction AS SELECT * FROM confsys.wf_rolebased_trans_restriction;
CREATE OR REPLACE VIEW public.cnfgtr_user_dtls AS SELECT * FROM confsys.cnfgtr_user_dtls;
GRANT ALL ON public.wf_rolebased_trans_restriction, public.cnfgtr_user_dtls TO ins, reins, confsys;
