-- Messages and rejection records: gen_message_structure that clsConfExHandlingBL (001_DbUtility)
-- reads by message id (its first four columns by position: heading, text with [@%] slots, alert
-- value, severity), INS.CNFGTR_MESSAGE_LOG that csLogError writes, and
-- INS.CNFGTR_MAN_SYS_REJECT_DTLS that dbutil's cfInsertRejectionDetails and the other rejection
-- methods (dbUtilityClass.vb) write, close and re-map.
SET ROLE ins;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_message_log (
    num_ref_no      numeric,
    dat_ref_date    timestamp,
    txt_error_msg   varchar(4000),
    txt_user_id     varchar(50),
    dat_system_time timestamp,
    txt_error_code  varchar(50),
    txt_tech_error  varchar(4000)
);

CREATE TABLE IF NOT EXISTS ins.cnfgtr_man_sys_reject_dtls (
    txt_map_proposal         varchar(50),
    txt_transaction_type     varchar(100),
    num_reject_code          numeric,
    txt_reject_desc          varchar(4000),
    dat_reject_date          timestamp,
    txt_reject_user_id       varchar(50),
    num_insert_trans_id      numeric,
    dat_insert_date          timestamp,
    txt_reject_remarks       varchar(4000),
    txt_reject_type          varchar(20),
    num_reference_number     numeric,
    txt_navigation_path      varchar(500),
    dat_reject_close_date    timestamp,
    txt_reject_close_user_id varchar(50),
    num_modify_trans_id      numeric,
    dat_modify_date          timestamp
);

RESET ROLE;
