-- What PaySlipService.getReceipts (003_PaySlipServices) reads as user ins: the configurator's
-- users (CONFSYS.CNFGTR_USER_MSTR, reached unqualified through a public synonym as in Oracle, here
-- a view in public), the receipts (payment entries) and their additional information, and
-- cnfgtr_decoder. Idempotent. No rows: the tests insert their own.
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_user_mstr (
    userid    varchar(50) PRIMARY KEY,
    upassword varchar(200),
    startdate timestamp,    -- a batch user (AuthenticationBL.BatchUserIsValid) is valid from
    enddate   timestamp,    -- startdate to enddate with status ACTIVE
    status    varchar(20),
    role_type varchar(20)
);
CREATE OR REPLACE VIEW public.cnfgtr_user_mstr AS SELECT * FROM confsys.cnfgtr_user_mstr;
GRANT ALL ON public.cnfgtr_user_mstr TO ins, reins, confsys;

CREATE TABLE IF NOT EXISTS ins.acc_payment_entry (
    num_instrument_id        numeric PRIMARY KEY,
    dat_instrument_rcvd_date timestamp,
    txt_payer_customer_id    varchar(50),
    txt_instrument_no        varchar(50),
    dat_instrument_date      timestamp,
    num_instrument_amt       numeric,
    num_house_bank_branch_cd numeric,
    txt_payment_mode_cd      varchar(20),
    num_deposit_office_cd    numeric,
    txt_status               varchar(30)
);

CREATE TABLE IF NOT EXISTS ins.acc_payment_addl_info (
    num_instrument_id  numeric PRIMARY KEY,
    num_payer_type     numeric,
    txt_payer_name     varchar(200),
    txt_information_3  varchar(200),
    txt_information_9  varchar(200),
    txt_information_20 varchar(200)
);

-- Turns the stored upassword into the text compared with the caller's password. The stored
-- form is the password's text itself, so it comes back unchanged.
CREATE OR REPLACE FUNCTION ins.cnfgtr_decoder(p_password varchar) RETURNS varchar
    LANGUAGE sql IMMUTABLE AS $$ SELECT p_password $$;

ALTER TABLE confsys.cnfgtr_user_mstr OWNER TO confsys;
ALTER TABLE ins.acc_payment_entry OWNER TO ins;
ALTER TABLE ins.acc_payment_addl_info OWNER TO ins;
ALTER FUNCTION ins.cnfgtr_decoder(varchar) OWNER TO ins;
