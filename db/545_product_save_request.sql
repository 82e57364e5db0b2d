-- Product save and custom requests of dbutil (001_DbUtility, dbutil.3 and DbUtilityClass.2):
-- INS.CNFGTR_SAVE_PRODUCT (SaveProduct/SaveProductNew; SaveProductTemp, which binds no user group) records the reference's transaction in the
-- register of all transactions, ins.cnfgtr_d_all_transactions (db/410), and returns 1;
-- cnfgtr_crt_custom_request (GenerateRequest) raises a request (status 'R') for the reference in
-- ins.cnfgtr_request (db/410).
SET ROLE ins;

CREATE OR REPLACE FUNCTION ins.cnfgtr_save_product(product_index varchar, repeat numeric, insert_trans_id numeric,
    insert_date timestamp, num_reference_number numeric, dat_reference_date timestamp, txt_status varchar,
    v_appsessionid numeric, v_websessionid varchar, v_userid varchar, v_office_code numeric, usergrpname varchar DEFAULT NULL,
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
