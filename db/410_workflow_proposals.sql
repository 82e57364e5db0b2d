-- The register of all transactions (written by INS.CNFGTR_SAVE_PRODUCT, db/545), the approval
-- requests with their approvals, the RI mappings and the transaction-status history that the
-- workflow jobs read (GeneralService's proposal lookups, the engine's approval checks, the policy
-- LOV). Columns as their statements name them. The proposal table GEN_PROP_INFORMATION_TAB is in
-- db/240.
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.cnfgtr_d_all_transactions (
    trans_id            varchar(50) PRIMARY KEY,   -- a link id of the workflow, compared as text
    trans_date          timestamp,
    prod_indx           varchar(50),
    status              varchar(50),
    active_flag         varchar(1),
    num_repeat          numeric,
    num_insert_trans_id numeric,
    dat_insert_date     timestamp,
    num_modify_trans_id numeric,
    num_app_session_id  numeric,
    txt_web_session_id  varchar(50),
    txt_user_id         varchar(50),
    num_office_code     numeric,
    txt_user_grp_name   varchar(100)
);

CREATE TABLE IF NOT EXISTS ins.cnfgtr_request (
    requestid              numeric PRIMARY KEY,
    trans_no               varchar(50),    -- a link id of the workflow, compared as text
    txt_deal_id            varchar(50),
    forwardedgprid         varchar(50),
    approveduserid         varchar(50),
    isapprovedandmodify    varchar(1),
    trans_date             timestamp,
    office_code            numeric,
    userid                 varchar(50),
    grpid                  varchar(50),
    prod_name              varchar(50),
    remarks                varchar(2000),
    request_status         varchar(1),     -- R raised, I in approval, A approved
    txt_workflow_appr_guid varchar(50),
    dat_request_date       timestamp,
    num_modify_trans_id    numeric,
    -- read and written by the approval escalation (MessageUtility, EscalationService; db/610)
    fromuser varchar(50), generate_date timestamp, assignid varchar(50), product_name varchar(200),
    customer_name varchar(200), customer_id varchar(50), moduleindx varchar(50), txt_intermediary_cd varchar(20),
    txt_intermediary_name varchar(200), num_insert_trans_id numeric, dat_insert_date timestamp, dat_modify_date timestamp
);
-- An approver's remarks on a request (cfApprovalRemarksDetails) and the reinsurance underwriting
-- mappings of a reference (cfIsRIApprovalApproved), as their statements read them.
CREATE TABLE IF NOT EXISTS ins.cnfgtr_request_approval (requestid numeric, date_of_approval timestamp, remarks varchar(2000));
CREATE TABLE IF NOT EXISTS ins.cnfgtr_ri_uw_map (ref_no varchar(50));
RESET ROLE;

SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_propstat_mstr (propstat_code varchar(20), propstat_desc varchar(200));
RESET ROLE;

-- The transaction-status history (a modified proposal's earlier transaction) and the LOB
-- directory captions that the notification inbox shows.
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.cnfgtr_tran_stat_hist (transaction_id varchar(50), transaction_id_old varchar(50));
RESET ROLE;
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_dir_mstr (dirindx varchar(50), dircaption varchar(200));
RESET ROLE;
