-- Product save and custom requests of dbutil (001_DbUtility, dbutil.3 and DbUtilityClass.2):
-- INS.CNFGTR_SAVE_PRODUCT (SaveProduct/SaveProductNew) records the reference's transaction in the
-- register of all transactions, ins.cnfgtr_d_all_transactions (the table the workflow and proposal
-- queries read by TRANS_ID, STATUS, PROD_INDX, ACTIVE_FLAG), and returns 1; cnfgtr_crt_custom_request
-- (GenerateRequest) raises a request (status 'R') for the reference in ins.cnfgtr_request.
SET ROLE ins;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_d_all_transactions (
    trans_id            varchar(50) PRIMARY KEY,   -- a link id of the workflow, compared as text
    trans_date          timestamp,
    prod_indx           varchar(50),
    status              varchar(50),
    active_flag         varchar(1),
    num_repeat          numeric,
    num_insert_trans_id numeric,
    dat_insert_date     timestamp,
    num_modify_trans_id numeric,
    num_app_session_id  numeric,
    txt_web_session_id  varchar(50),
    txt_user_id         varchar(50),
    num_office_code     numeric,
    txt_user_grp_name   varchar(100)
);

CREATE OR REPLACE FUNCTION ins.cnfgtr_save_product(product_index varchar, repeat numeric, insert_trans_id numeric,
    insert_date timestamp, num_reference_number numeric, dat_reference_date timestamp, txt_status varchar,
    v_appsessionid numeric, v_websessionid varchar, v_userid varchar, v_office_code numeric, usergrpname varchar,
    OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$
BEGIN
    IF num_reference_number IS NULL OR product_index IS NULL THEN
        e_msg := 'Reference number and product are required';
        result := -1;
        RETURN;
    END IF;
    INSERT INTO ins.cnfgtr_d_all_transactions AS t VALUES (num_reference_number, dat_reference_date, product_index,
        txt_status, 'A', repeat, insert_trans_id, insert_date, NULL, v_appsessionid, v_websessionid, v_userid,
        v_office_code, usergrpname)
    ON CONFLICT (trans_id) DO UPDATE SET trans_date = EXCLUDED.trans_date, prod_indx = EXCLUDED.prod_indx,
        status = EXCLUDED.status, num_repeat = EXCLUDED.num_repeat, num_modify_trans_id = EXCLUDED.num_insert_trans_id,
        num_app_session_id = EXCLUDED.num_app_session_id, txt_web_session_id = EXCLUDED.txt_web_session_id,
        txt_user_id = EXCLUDED.txt_user_id, num_office_code = EXCLUDED.num_office_code,
        txt_user_grp_name = EXCLUDED.txt_user_grp_name;
    result := 1;
END $$;

CREATE SEQUENCE IF NOT EXISTS ins.seq_cnfgtr_request;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_request (
    requestid              numeric PRIMARY KEY,
    trans_no               varchar(50),    -- a link id of the workflow, compared as text
    txt_deal_id            varchar(50),
    forwardedgprid         varchar(50),
    approveduserid         varchar(50),
    isapprovedandmodify    varchar(1),
    trans_date             timestamp,
    office_code            numeric,
    userid                 varchar(50),
    grpid                  varchar(50),
    prod_name              varchar(50),
    remarks                varchar(2000),
    request_status         varchar(1),     -- R raised, I in approval, A approved
    txt_workflow_appr_guid varchar(50),
    dat_request_date       timestamp,
    num_modify_trans_id    numeric
);

CREATE OR REPLACE FUNCTION ins.cnfgtr_crt_custom_request(i_ref_no numeric, i_ref_date timestamp, i_office_code numeric,
    i_user_id varchar, i_grp_id varchar, i_prod_name varchar, i_remarks varchar, OUT o_msg varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF i_ref_no IS NULL THEN o_msg := 'Reference number is required'; RETURN; END IF;
    INSERT INTO ins.cnfgtr_request (requestid, trans_no, trans_date, office_code, userid, grpid, prod_name, remarks,
        request_status, dat_request_date)
    VALUES (nextval('ins.seq_cnfgtr_request'), i_ref_no, i_ref_date, i_office_code, i_user_id, i_grp_id, i_prod_name,
        i_remarks, 'R', localtimestamp(0));
END $$;

RESET ROLE;
