-- The service transaction log of GenLogging (002_GeneralServiceBL): LogServiceTransaction takes
-- its log id from "SELECT INS.SERVICE_TRANLOG_SEQ.nextval from dual", and TrackConfigDependency
-- (also AuthenticationBL's) writes "INSERT INTO INS.SERVICE_TRANSACTION_LOG(ServiceContext,
-- ServiceMethod,ServiceUserID,ServiceTokenID,ServiceLogDtls) VALUES(...)".
SET ROLE ins;

CREATE SEQUENCE IF NOT EXISTS ins.service_tranlog_seq;

CREATE TABLE IF NOT EXISTS ins.service_transaction_log (
    servicecontext varchar(100),
    servicemethod  varchar(200),
    serviceuserid  varchar(100),
    servicetokenid varchar(100),
    servicelogdtls varchar(4000),
    -- what GenLogging's "AdoNetAppender" (log4net configuration) writes besides
    servicetranlogid      numeric,
    num_session_id        numeric,
    auditlogtransactionid varchar(100),
    custommessage         varchar(4000),
    messageid             varchar(100),
    logtype               varchar(10),
    hashlog               varchar(4000),
    dat_log_date          timestamp DEFAULT clock_timestamp()
);

RESET ROLE;
