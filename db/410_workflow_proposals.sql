-- The transaction-status and approval-request tables that the workflow jobs read
-- (GeneralService's proposal lookups, the engine's approval checks, the policy LOV), and the mode
-- of operation a group has on a product. Columns as their statements name them. The proposal
-- table GEN_PROP_INFORMATION_TAB is in db/240.
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.cnfgtr_d_all_transactions (trans_id varchar(50), status varchar(20), active_flag varchar(1));
CREATE TABLE IF NOT EXISTS ins.cnfgtr_request (requestid numeric, trans_no varchar(50), txt_deal_id varchar(50),
    grpid varchar(50), forwardedgprid varchar(50), request_status varchar(1), remarks varchar(2000),
    txt_workflow_appr_guid varchar(50), approveduserid varchar(50), isapprovedandmodify varchar(1),
    num_modify_trans_id numeric);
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
