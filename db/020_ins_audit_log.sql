-- The transaction audit log that DataObjectClass.MaintainTransactionLog (001_DbUtility) writes
-- ("INSERT INTO CNFGTR_TRANS_AUDIT_LOG (NUM_SESSION_ID, NUM_TRANSACTION_ID, DAT_TRANS_DATE,
-- TXT_TRANS_TYPE, TXT_USER_ID, NUM_TRANS_TYPE) ...") and TransAuditLog (002) counts by
-- transaction id.
SET ROLE ins;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_trans_audit_log (
    num_session_id     numeric,
    num_transaction_id numeric,
    dat_trans_date     timestamp,
    txt_trans_type     varchar(500),   -- "MODULE--PRODUCT--MODE"
    txt_user_id        varchar(50),
    num_trans_type     numeric,
    -- the main audit row of INS.PROC_INSERT_AUDIT_LOG (db/510, dbutil.SaveMainTransactionAuditLogDetails)
    txt_workflow_guid  varchar(50),
    txt_reference_no   varchar(50),
    num_status         numeric,
    num_module         numeric,
    txt_node_index     varchar(10),
    txt_trans_name     varchar(100),
    txt_context_source_type varchar(50),
    txt_user_role      varchar(50)
);

RESET ROLE;
