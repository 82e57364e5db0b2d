-- Reference and policy numbers that dbutil (001_DbUtility, dbutil.8/9/10) asks for through
-- getProcArrayList: each kind of number is a control number in confsys.cnfgtr_ctrl_num, counted up
-- inside the caller's transaction (CNFGTR_TRANS_ID_DAT and its quotation, declaration and renewal
-- notice forms); CNFGTR_ctrl_num_SEQ_updation moves a counter past a number given from outside;
-- proc_update_policy_no records a number made for a reference.
SET ROLE confsys;

CREATE TABLE IF NOT EXISTS confsys.cnfgtr_ctrl_num (
    txt_seq_code  varchar(30) PRIMARY KEY,   -- REF_NUM, QUOTE_NUM, DECL_NUM, RENEWAL_NOTICE
    num_seq_value numeric NOT NULL
);
INSERT INTO confsys.cnfgtr_ctrl_num VALUES ('REF_NUM', 0), ('QUOTE_NUM', 0), ('DECL_NUM', 0), ('RENEWAL_NOTICE', 0)
ON CONFLICT DO NOTHING;

-- The next number of one kind (the row lock keeps two callers from taking the same one).
CREATE OR REPLACE FUNCTION confsys.cnfgtr_next_ctrl_num(p_code varchar) RETURNS numeric
LANGUAGE sql AS $$
    UPDATE confsys.cnfgtr_ctrl_num SET num_seq_value = num_seq_value + 1
    WHERE txt_seq_code = p_code RETURNING num_seq_value $$;

-- Result 1 when the counter of SEQ_CODE now stands at SEQ_VALUE or past it, -1 for an unknown code.
CREATE OR REPLACE FUNCTION confsys.cnfgtr_ctrl_num_seq_updation(seq_code varchar, seq_value numeric) RETURNS numeric
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE confsys.cnfgtr_ctrl_num SET num_seq_value = GREATEST(num_seq_value, seq_value)
    WHERE txt_seq_code = seq_code;
    RETURN CASE WHEN FOUND THEN 1 ELSE -1 END;
END $$;

RESET ROLE;
SET ROLE ins;

-- A new reference number and its date (the day, as the callers compare dates); Result 1 when made.
CREATE OR REPLACE FUNCTION ins.cnfgtr_trans_id_dat(prod_indx varchar DEFAULT NULL,
    OUT trans_no numeric, OUT trans_date timestamp, OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$
BEGIN
    trans_no := confsys.cnfgtr_next_ctrl_num('REF_NUM');
    trans_date := current_date;
    result := CASE WHEN trans_no IS NULL THEN 0 ELSE 1 END;
    IF result = 0 THEN e_msg := 'No control number REF_NUM'; END IF;
END $$;

CREATE OR REPLACE FUNCTION ins.cnfgtr_trans_id_dat_quatation(prod_indx varchar DEFAULT NULL,
    OUT trans_no varchar, OUT trans_date timestamp, OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$
BEGIN
    trans_no := confsys.cnfgtr_next_ctrl_num('QUOTE_NUM');
    trans_date := current_date;
    result := CASE WHEN trans_no IS NULL THEN 0 ELSE 1 END;
    IF result = 0 THEN e_msg := 'No control number QUOTE_NUM'; END IF;
END $$;

CREATE OR REPLACE FUNCTION ins.cnfgtr_trans_id_declaration(prod_indx varchar DEFAULT NULL,
    OUT trans_no varchar, OUT trans_date timestamp, OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$
BEGIN
    trans_no := confsys.cnfgtr_next_ctrl_num('DECL_NUM');
    trans_date := current_date;
    result := CASE WHEN trans_no IS NULL THEN 0 ELSE 1 END;
    IF result = 0 THEN e_msg := 'No control number DECL_NUM'; END IF;
END $$;

CREATE OR REPLACE FUNCTION ins.cnfgtr_trans_id_renewal_notice(prod_indx varchar DEFAULT NULL,
    OUT trans_no varchar, OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$
BEGIN
    trans_no := confsys.cnfgtr_next_ctrl_num('RENEWAL_NOTICE');
    result := CASE WHEN trans_no IS NULL THEN 0 ELSE 1 END;
    IF result = 0 THEN e_msg := 'No control number RENEWAL_NOTICE'; END IF;
END $$;

-- The numbers made for a reference (policy number and the like), one per kind (i_num_id).
CREATE TABLE IF NOT EXISTS ins.cnfgtr_ref_numbers (
    num_reference_number numeric,
    dat_reference_date   timestamp,
    txt_num_id           varchar(12),
    num_number           numeric,
    PRIMARY KEY (num_reference_number, dat_reference_date, txt_num_id)
);

CREATE OR REPLACE FUNCTION ins.proc_update_policy_no(i_ref_no numeric, i_ref_date timestamp,
    i_number numeric, i_num_id varchar, OUT o_msg varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF i_ref_no IS NULL OR i_num_id IS NULL THEN
        o_msg := 'Reference number and number id are required';
        RETURN;
    END IF;
    INSERT INTO ins.cnfgtr_ref_numbers VALUES (i_ref_no, i_ref_date, i_num_id, i_number)
    ON CONFLICT (num_reference_number, dat_reference_date, txt_num_id) DO UPDATE SET num_number = EXCLUDED.num_number;
END $$;

RESET ROLE;
