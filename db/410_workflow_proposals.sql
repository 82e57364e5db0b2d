-- The proposal, transaction-status and approval-request tables that the workflow jobs read
-- (GeneralService's proposal lookups, the engine's approval checks, the policy LOV), and the mode
-- of operation a group has on a product. Columns as their statements name them.
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.gen_prop_information_tab (num_reference_number varchar(50), dat_reference_date timestamp,
    txt_product_index varchar(20), txt_customer_name varchar(200), num_polciy_no numeric, txt_policy_no_char varchar(50),
    txt_covernote_no varchar(50), txt_active_flag varchar(10), txt_deal_id varchar(50), num_transfer_fee numeric,
    num_total_si numeric, num_endorsement_si numeric, num_basic_premium numeric, num_net_premium numeric,
    num_service_tax numeric, num_stamp_duty numeric, num_total_premium numeric, num_terrorism_premium numeric,
    num_endorsement_premium numeric, num_endorsement_service_tax numeric, num_endorsement_stamp_duty numeric,
    num_endorsement_erf_amount numeric, num_endorsement_terrorism_prem numeric, num_erf_amount numeric,
    num_net_od_premium numeric, num_net_tp_premium numeric, num_od_loading_rate numeric, num_tp_loading_rate numeric,
    txt_customer_id varchar(50), txt_quotation_number varchar(50), num_covernote_no numeric, txt_modeofoperation varchar(50),
    dat_policy_eff_fromdate timestamp);
CREATE TABLE IF NOT EXISTS ins.cnfgtr_d_all_transactions (trans_id varchar(50), status varchar(20), active_flag varchar(1),
    trans_date timestamp, prod_indx varchar(50));
CREATE TABLE IF NOT EXISTS ins.cnfgtr_request (requestid numeric, trans_no varchar(50), txt_deal_id varchar(50),
    grpid varchar(50), forwardedgprid varchar(50), request_status varchar(1), remarks varchar(2000),
    txt_workflow_appr_guid varchar(50), approveduserid varchar(50), isapprovedandmodify varchar(1),
    num_modify_trans_id numeric);
RESET ROLE;

SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_propstat_mstr (propstat_code varchar(20), propstat_desc varchar(200));
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_priv_grp_prod_mop (grpid varchar(50), prodindx varchar(20), mopid varchar(20));
RESET ROLE;

-- The transaction-status history (a modified proposal's earlier transaction) and the LOB
-- directory captions that the notification inbox shows.
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.cnfgtr_tran_stat_hist (transaction_id varchar(50), transaction_id_old varchar(50));
RESET ROLE;
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_dir_mstr (dirindx varchar(50), dircaption varchar(200));
RESET ROLE;
