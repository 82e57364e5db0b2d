-- Mail and SMS of MessageUtility (002_GeneralServiceBL) through DataAccessClass (001):
-- every send writes a status row (cfInsertMailSMSStatus: IS_SUCCESS 'S' or 'F'; DT_TIME is not in
-- the insert, so it takes the time of the insert, to the second as Oracle's DATE), the retry
-- services read the failed rows back (cfGetMessageDeliveryFailureDetails) and update or delete
-- them by recipient and DT_TIME; the birthday ('B') and custom ('C') messages are rows of
-- EMAIL_SMS_MESSAGE, sent to the customers of GENMST_CUSTOMER; attachment file names take
-- INS.SEQ_WORKFLOW_ATTACHMENTDOC.NEXTVAL (cfGetWFAttachmentDocSeqNumber).
SET ROLE ins;

CREATE SEQUENCE IF NOT EXISTS ins.seq_workflow_attachmentdoc;

CREATE TABLE IF NOT EXISTS ins.email_sms_status (
    is_mail_sms       varchar(1),
    txt_message_to    varchar(500),
    txt_message_from  varchar(500),
    txt_subject       varchar(1000),
    txt_attachmentdoc varchar(4000),
    txt_copy          varchar(500),
    txt_message_body  varchar(4000),
    txt_remarks       varchar(1000),
    is_success        varchar(1),
    txt_error_desc    varchar(4000),
    dt_time           timestamp(0) DEFAULT localtimestamp(0)
);

CREATE TABLE IF NOT EXISTS ins.email_sms_message (
    txt_message_type           varchar(1),
    txt_subject                varchar(1000),
    txt_message_body           varchar(4000),
    txt_attachmentdoc          varchar(4000),
    txt_is_sms                 varchar(1),
    txt_is_mail                varchar(1),
    txt_message_delivery_mode  varchar(1),
    dat_message_last_sent_time timestamp(0)
);

CREATE TABLE IF NOT EXISTS ins.genmst_customer (
    txt_customer_cd varchar(20),
    dat_birth_dt    timestamp(0),
    txt_mobile      varchar(20),
    txt_email       varchar(200)
);

RESET ROLE;
