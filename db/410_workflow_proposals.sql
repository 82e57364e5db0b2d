-- The transaction-status history that the workflow jobs read (GeneralService's proposal lookups,
-- the engine's approval checks, the policy LOV). Columns as their statements name them. The
-- proposal table GEN_PROP_INFORMATION_TAB is in db/240, the register of all transactions and the
-- approval requests (CNFGTR_D_ALL_TRANSACTIONS, CNFGTR_REQUEST) in db/545.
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
