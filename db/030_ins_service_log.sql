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
    servicelogdtls varchar(4000)
);

RESET ROLE;
