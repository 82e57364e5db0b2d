-- The audit and rule logs that dbutil (001_DbUtility, dbutil.vb and dbutil.11) writes through
-- getProcArrayList: INS.PROC_INSERT_AUDIT_LOG (the main row in ins.cnfgtr_trans_audit_log, db/020,
-- with a new transaction id from the table's one sequence, db/100, when none is given),
-- INS.PROC_INSERT_AUDIT_LOG_DTLS_UW (one underwriting step), INS.BLAZE_LOG_XML and
-- INS.BLAZE_LOG_TAB (a rule run logged for two references; '1' when logged).
SET ROLE ins;

CREATE OR REPLACE FUNCTION ins.proc_insert_audit_log(i_num_auth_token_id varchar, i_num_transaction_id varchar,
    i_dat_trans_date timestamp, i_txt_trans_type varchar, i_txt_user_id varchar, i_num_trans_type numeric,
    i_num_workflow_guid varchar, i_num_reference_no varchar, i_status numeric, i_num_module numeric,
    i_txt_node_index varchar, i_txt_transname varchar, i_txt_contextsourcetype varchar, i_txt_user_role varchar,
    OUT o_txt_error_text varchar, OUT o_num_transaction_id numeric)
LANGUAGE plpgsql AS $$
BEGIN
    IF i_num_transaction_id ~ '^\s*\d+\s*$' THEN
        o_num_transaction_id := i_num_transaction_id::numeric;
    ELSIF i_num_transaction_id IS NULL THEN
        o_num_transaction_id := nextval('ins.seq_audit_trans_id');
    ELSE
        o_txt_error_text := 'Transaction id is not a number: ' || i_num_transaction_id;
        RETURN;
    END IF;
    INSERT INTO ins.cnfgtr_trans_audit_log (num_session_id, num_transaction_id, dat_trans_date, txt_trans_type,
        txt_user_id, num_trans_type, txt_workflow_guid, txt_reference_no, status, num_module, txt_node_index,
        txt_trans_name, txt_context_source_type, txt_user_role)
    VALUES (CASE WHEN i_num_auth_token_id ~ '^\s*\d+\s*$' THEN i_num_auth_token_id::numeric END, o_num_transaction_id,
        i_dat_trans_date, i_txt_trans_type, i_txt_user_id, i_num_trans_type, i_num_workflow_guid, i_num_reference_no,
        i_status, i_num_module, i_txt_node_index, i_txt_transname, i_txt_contextsourcetype, i_txt_user_role);
END $$;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_trans_audit_log_dtls_uw (
    num_transaction_id    varchar(15),
    txt_product_index     varchar(10),
    txt_product_code      varchar(5),
    txt_mode_of_operation varchar(50),
    num_block_id          varchar(8),
    num_section_id        varchar(8),
    dat_insert_date       timestamp
);

CREATE OR REPLACE FUNCTION ins.proc_insert_audit_log_dtls_uw(i_num_transaction_id varchar, i_txt_product_index varchar,
    i_txt_product_code varchar, i_txt_mode_of_operation varchar, i_num_blockid varchar, i_num_sectionid varchar,
    OUT o_txt_error_text varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF i_num_transaction_id IS NULL THEN
        o_txt_error_text := 'Transaction id is required';
        RETURN;
    END IF;
    INSERT INTO ins.cnfgtr_trans_audit_log_dtls_uw VALUES (i_num_transaction_id, i_txt_product_index,
        i_txt_product_code, i_txt_mode_of_operation, i_num_blockid, i_num_sectionid, localtimestamp(0));
END $$;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_blaze_log (
    txt_ref_num1 varchar(30),
    txt_ref_num2 varchar(30),
    txt_log_type varchar(3),     -- XML or TAB
    txt_user_id  varchar(100),
    dat_log_date timestamp
);

CREATE OR REPLACE FUNCTION ins.blaze_log_xml(i_ref_num1 varchar, i_ref_num2 varchar, i_usr varchar, OUT o_msg varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF i_ref_num1 IS NULL THEN o_msg := 'Reference number is required'; RETURN; END IF;
    INSERT INTO ins.cnfgtr_blaze_log VALUES (i_ref_num1, i_ref_num2, 'XML', i_usr, localtimestamp(0));
    o_msg := '1';
END $$;

CREATE OR REPLACE FUNCTION ins.blaze_log_tab(i_ref_num1 varchar, i_ref_num2 varchar, i_usr varchar, OUT o_msg varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF i_ref_num1 IS NULL THEN o_msg := 'Reference number is required'; RETURN; END IF;
    INSERT INTO ins.cnfgtr_blaze_log VALUES (i_ref_num1, i_ref_num2, 'TAB', i_usr, localtimestamp(0));
    o_msg := '1';
END $$;

RESET ROLE;
