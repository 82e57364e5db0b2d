-- The transaction audit log that DataObjectClass.MaintainTransactionLog (001_DbUtility) writes
-- ("INSERT INTO CNFGTR_TRANS_AUDIT_LOG (NUM_SESSION_ID, NUM_TRANSACTION_ID, DAT_TRANS_DATE,
-- TXT_TRANS_TYPE, TXT_USER_ID, NUM_TRANS_TYPE) ...") and TransAuditLog (002) counts by
-- transaction id. GenLogging.TransAuditLogMain (002) writes the rest of a row through the log4net
-- appender "AdoNetTransAuditLogMainAppender" (ins.proc_trans_audit_log_main, db/100).
SET ROLE ins;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_trans_audit_log (
    num_session_id     numeric,
    num_transaction_id numeric,
    dat_trans_date     timestamp,
    txt_trans_type     varchar(500),   -- "MODULE--PRODUCT--MODE"
    txt_user_id        varchar(50),
    num_trans_type     numeric,
    -- the main audit row: TransAuditLog (002) through INS.PROC_TRANS_AUDIT_LOG_MAIN (db/100) and
    -- dbutil.SaveMainTransactionAuditLogDetails through INS.PROC_INSERT_AUDIT_LOG (db/510)
    txt_workflow_guid  varchar(100),
    txt_reference_no   varchar(100),
    status             numeric,        -- TransAuditLogStatus: 0 Initiated, 1 Success, -1 Failed
    num_module         numeric,        -- TransAuditLogModule
    txt_node_index     varchar(100),
    txt_trans_name     varchar(200),
    txt_context_source_type varchar(100),
    txt_user_role      varchar(100)
);

RESET ROLE;
