-- The quotation log and the reference map of dbutil (001_DbUtility, dbutil.2 and dbUtilityClass.vb):
-- Quote_Insert_Log (SaveQTLog) logs a quotation's new status with its previous one and makes that
-- row the quotation's current row; Quote_Update_Log (UpdateQTLog) updates the current row;
-- Multi_Prop_Quote_Log (EnableQTLog) sets the current row's proposal status back to 'A';
-- Set_AssignQuoteUserStatus assigns the quotation to another user; Insert_Trans_MAP (SaveTransMap)
-- maps a new reference to its parent. Each returns its error text in o_txt_errm (null when done).
SET ROLE ins;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_quote_log (
    txt_quotation_id        varchar(20),
    txt_parent_quotation_id varchar(20),
    txt_status              varchar(20),
    txt_old_status          varchar(20),
    dat_log_date            timestamp,
    txt_user_id             varchar(100),
    txt_proposal_status     varchar(20),
    num_current             numeric    -- 1 on the quotation's current row
);

CREATE OR REPLACE FUNCTION ins.quote_insert_log(i_txt_quotation_id varchar, i_txt_parent_quotation_id varchar,
    i_txt_status varchar, i_txt_old_status varchar, i_dt_log_date timestamp, i_txt_user_id varchar,
    i_propsal_status_multi varchar, OUT o_txt_errm varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF i_txt_quotation_id IS NULL THEN o_txt_errm := 'Quotation id is required'; RETURN; END IF;
    UPDATE ins.cnfgtr_quote_log SET num_current = 0 WHERE txt_quotation_id = i_txt_quotation_id;
    INSERT INTO ins.cnfgtr_quote_log VALUES (i_txt_quotation_id, i_txt_parent_quotation_id, i_txt_status,
        i_txt_old_status, i_dt_log_date, i_txt_user_id, i_propsal_status_multi, 1);
END $$;

CREATE OR REPLACE FUNCTION ins.quote_update_log(i_txt_quotation_id varchar, i_txt_parent_quotation_id varchar,
    i_txt_status varchar, i_txt_old_status varchar, i_dt_log_date timestamp, i_txt_user_id varchar,
    i_propsal_status_multi varchar, OUT o_txt_errm varchar)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE ins.cnfgtr_quote_log SET txt_parent_quotation_id = coalesce(i_txt_parent_quotation_id, txt_parent_quotation_id),
        txt_status = i_txt_status, txt_old_status = i_txt_old_status, dat_log_date = i_dt_log_date,
        txt_user_id = i_txt_user_id, txt_proposal_status = i_propsal_status_multi
    WHERE txt_quotation_id = i_txt_quotation_id AND num_current = 1;
    IF NOT FOUND THEN o_txt_errm := 'No log for quotation ' || coalesce(i_txt_quotation_id, ''); END IF;
END $$;

CREATE OR REPLACE FUNCTION ins.multi_prop_quote_log(i_txt_quotation_id varchar, OUT o_txt_errm varchar)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE ins.cnfgtr_quote_log SET txt_proposal_status = 'A'
    WHERE txt_quotation_id = i_txt_quotation_id AND num_current = 1;
    IF NOT FOUND THEN o_txt_errm := 'No log for quotation ' || coalesce(i_txt_quotation_id, ''); END IF;
END $$;

CREATE OR REPLACE FUNCTION ins.set_assignquoteuserstatus(i_txt_quotation_id varchar, i_txt_user_id varchar,
    OUT o_txt_errm varchar)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE ins.cnfgtr_quote_log SET txt_user_id = i_txt_user_id
    WHERE txt_quotation_id = i_txt_quotation_id AND num_current = 1;
    IF NOT FOUND THEN o_txt_errm := 'No log for quotation ' || coalesce(i_txt_quotation_id, ''); END IF;
END $$;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_trans_map (
    txt_new_id          varchar(20),
    txt_parent_id       varchar(20),
    txt_status          varchar(20),
    num_renewal_premium numeric,
    dat_insert_date     timestamp
);

CREATE OR REPLACE FUNCTION ins.insert_trans_map(i_txt_new_id varchar, i_txt_parent_id varchar, i_txt_status varchar,
    i_num_er numeric, OUT o_txt_errm varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF i_txt_new_id IS NULL THEN o_txt_errm := 'Reference number is required'; RETURN; END IF;
    INSERT INTO ins.cnfgtr_trans_map VALUES (i_txt_new_id, i_txt_parent_id, i_txt_status, i_num_er, localtimestamp(0));
END $$;

RESET ROLE;
