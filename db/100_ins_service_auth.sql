-- Sign-in, tokens and batch services of AuthenticationBL (002_GeneralServiceBL), and the audit
-- routines GenLogging and TransAuditLog call:
--   INS.SERVICE_USER_AUTH    a service token per user and auth type (NUM_IS_ACTIVE 1 while in use)
--   INS.BATCH_SERVICE_AUTH   a registered batch: its hash value, access token and expiry
--   INS.CNFGTR_USER_LOG      a sign-in (session) per token, LOGGEDOFF set at sign-out; written by
--                            the log4net appender "AdoNetTransAuthenticationLogAppender"
--   INS.CNFGTR_TRANS_AUDIT_LOG_UW  the UW details of an audit transaction
--                            ("AdoNetTransAuditLogDetailsUWAppender")
--   the privilege tables IsAuthorized reads (confsys; the two it names unqualified through views
--   in public, as Oracle's public synonyms).
SET ROLE ins;

CREATE SEQUENCE IF NOT EXISTS ins.seq_audit_session_id;
CREATE SEQUENCE IF NOT EXISTS ins.seq_audit_trans_id;

CREATE TABLE IF NOT EXISTS ins.service_user_auth (
    txt_user_id     varchar(50),
    txt_auth_token  varchar(100),
    num_is_active   numeric,
    dat_insert_date timestamp,
    dat_modify_date timestamp,
    auth_type       varchar(50),
    remarks         varchar(500)
);

CREATE TABLE IF NOT EXISTS ins.batch_service_auth (
    txt_batch_id        varchar(100) PRIMARY KEY,
    txt_user_id         varchar(50),
    txt_hash_value      varchar(200),
    txt_auth_token      varchar(200),
    num_is_active       numeric,
    dat_insert_date     timestamp,
    num_insert_trans_id numeric,
    dat_modify_date     timestamp,
    num_modify_trans_id numeric,
    dat_expiry_date     timestamp,
    remarks             varchar(500)
);

CREATE TABLE IF NOT EXISTS ins.cnfgtr_user_log (
    userid      varchar(50),
    loggedon    timestamp,
    office_code numeric,
    sessionid   numeric,
    ip          varchar(50),
    client_ip   varchar(50),
    source      varchar(50),
    tokenid     varchar(100),
    loggedoff   timestamp
);

CREATE TABLE IF NOT EXISTS ins.cnfgtr_trans_audit_log_uw (
    num_transaction_id numeric,
    txt_product_indx   varchar(100),
    txt_product_code   varchar(100),
    txt_mod_operation  varchar(100),
    txt_block_id       varchar(100),
    txt_section_id     varchar(100),
    dat_insert_date    timestamp DEFAULT clock_timestamp()
);

-- A new session id for a sign-in (called without parentheses, as Oracle allows).
CREATE OR REPLACE FUNCTION ins.func_new_audit_session_id() RETURNS numeric
    LANGUAGE sql AS $$ SELECT nextval('ins.seq_audit_session_id')::numeric $$;

-- A new audit transaction id (TransAuditLog, status Initiated).
CREATE OR REPLACE FUNCTION ins.func_new_audit_trans_id() RETURNS numeric
    LANGUAGE sql AS $$ SELECT nextval('ins.seq_audit_trans_id')::numeric $$;

-- The session of the sign-in that issued the token (the latest), or -1 when there is none.
CREATE OR REPLACE FUNCTION ins.func_user_sessionid_by_tokenid(p_token_id varchar) RETURNS numeric
    LANGUAGE sql AS $$
    SELECT coalesce((SELECT sessionid FROM ins.cnfgtr_user_log WHERE tokenid = p_token_id
                     ORDER BY loggedon DESC NULLS LAST LIMIT 1), -1) $$;

-- 1 when the time p_time ('dd/mm/yyyy hh24:mi:ss') plus p_days and p_minutes has passed, else 0
-- or -1 (Oracle's SIGN of now less that time). AuthenticationBL: a token is expired when > 0.
CREATE OR REPLACE FUNCTION ins.log_time_differ(p_time varchar, p_days numeric, p_minutes numeric)
RETURNS numeric LANGUAGE sql AS $$
    SELECT sign(extract(epoch FROM date_trunc('second', localtimestamp) - (to_timestamp(p_time, 'DD/MM/YYYY HH24:MI:SS')::timestamp
                + p_days * interval '1 day' + p_minutes * interval '1 minute')))::numeric $$;

-- Now plus p_days and p_minutes, as 'dd/mm/yyyy hh24:mi:ss' (a batch token's expiry).
CREATE OR REPLACE FUNCTION ins.get_future_date(p_days numeric, p_minutes numeric) RETURNS varchar
    LANGUAGE sql AS $$
    SELECT to_char(date_trunc('second', localtimestamp) + p_days * interval '1 day' + p_minutes * interval '1 minute',
                   'DD/MM/YYYY HH24:MI:SS')::varchar $$;

-- "AdoNetTransAuditLogMainAppender": an Initiated record (status 0) adds the transaction's row;
-- a Success or Failed record completes the Initiated row of its transaction id.
CREATE OR REPLACE FUNCTION ins.proc_trans_audit_log_main(p_session_id numeric, p_transaction_id numeric,
    p_trans_type varchar, p_user_id varchar, p_num_trans_type numeric, p_workflow_guid varchar,
    p_reference_no varchar, p_status numeric, p_module numeric, p_node_indx varchar,
    p_trans_name varchar, p_context_source varchar, p_user_role varchar)
RETURNS numeric LANGUAGE plpgsql AS $$
BEGIN
    IF p_status = 0 THEN
        INSERT INTO ins.cnfgtr_trans_audit_log (num_session_id, num_transaction_id, dat_trans_date,
            txt_trans_type, txt_user_id, num_trans_type, status, txt_workflow_guid, txt_reference_no,
            num_module, txt_node_index, txt_trans_name, txt_context_source_type, txt_user_role)
        VALUES (p_session_id, p_transaction_id, date_trunc('second', localtimestamp), p_trans_type, p_user_id,
            p_num_trans_type, p_status, p_workflow_guid, p_reference_no, p_module, p_node_indx,
            p_trans_name, p_context_source, p_user_role);
    ELSE
        UPDATE ins.cnfgtr_trans_audit_log
           SET status = p_status, dat_trans_date = date_trunc('second', localtimestamp), txt_trans_type = p_trans_type,
               txt_workflow_guid = p_workflow_guid, txt_reference_no = p_reference_no,
               txt_node_index = p_node_indx, txt_trans_name = p_trans_name,
               txt_context_source_type = p_context_source, txt_user_role = p_user_role
         WHERE num_transaction_id = p_transaction_id AND status = 0;
    END IF;
    RETURN p_transaction_id;
END $$;

RESET ROLE;

SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_priv_grp (grpid varchar(50), priv_indx varchar(20), priv_type varchar(1));
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_mod_node_map (modindx varchar(20), nodeindx varchar(20), show_product numeric);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_dir_prod_map (dirindx varchar(50), nodeindx varchar(20));
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_priv_grp_prod_mop (grpid varchar(50), prodindx varchar(20), mopid varchar(20));
RESET ROLE;
CREATE OR REPLACE VIEW public.cnfgtr_dir_prod_map AS SELECT * FROM confsys.cnfgtr_dir_prod_map;
CREATE OR REPLACE VIEW public.cnfgtr_priv_grp_prod_mop AS SELECT * FROM confsys.cnfgtr_priv_grp_prod_mop;
GRANT ALL ON public.cnfgtr_dir_prod_map, public.cnfgtr_priv_grp_prod_mop TO ins, reins, confsys;

-- cnfgtr_decoder (db/300) for the RI user reins too, who reaches it unqualified (LOGON.ClsLogin
-- under AuthenticateRI), as through Oracle's public synonym.
CREATE OR REPLACE FUNCTION public.cnfgtr_decoder(p_password varchar) RETURNS varchar
    LANGUAGE plpgsql IMMUTABLE AS $$ BEGIN RETURN ins.cnfgtr_decoder(p_password); END $$;
