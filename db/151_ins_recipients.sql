-- Who mail and SMS go to (DataAccessClass, 001): users' mail addresses and names
-- (confsys.CNFGTR_USER_DTLS, by group through CNFGTR_GRP_USER: cfGetNotificationMailAddress,
-- cfGetUserMailID), the mobile numbers of the employees and intermediaries behind the users
-- (CODE; cfGetNotificationMobileNumber), the customer and the intermediary of a proposal's deal
-- (cfGetCustomerEmail, cfGetDealEmail), and the workflow notifications sent per state
-- (cfInsertMailSend, cfInsertSMSSend, cfGetEmailNotification, cfGetSMSNotification: one row per
-- group of CONFSYS.CNFGTR_GRP_MSTR; a flag not yet set reads 0). The proposal, group and
-- notification tables themselves are in db/240 and db/400.
-- Codes are text: the code compares them with text (CODE, binds).
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_user_dtls (
    userid    varchar(50),
    username  varchar(200),
    txt_email varchar(200),
    code      varchar(20),
    category  varchar(50)    -- INTERMEDIARY, ... (DataAccessClass's view restriction, db/450)
);
RESET ROLE;

SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.genmst_employee (num_employee_cd varchar(20), txt_mobile varchar(20), txt_employee_name varchar(200));

CREATE TABLE IF NOT EXISTS ins.genmst_intermediary (
    txt_intermediary_cd varchar(20),
    txt_mobile          varchar(20),
    txt_email           varchar(200),
    txt_intermediary_name      varchar(200),
    txt_parent_intermediary_cd varchar(20)
);

CREATE TABLE IF NOT EXISTS ins.gen_deal_details (txt_deal_id varchar(30), txt_intermediary_cd varchar(20),
    num_product_cd numeric, txt_deal_status varchar(20), dat_start_dt timestamp, dat_end_dt timestamp,
    txt_covernote_flag varchar(1), num_bank_id numeric, num_office_cd numeric, txt_subuser_cd varchar(50),
    num_prim_mo_employee_no numeric, num_prim_vertical_cd numeric, num_sec_mo_employee_no numeric,
    num_sec_vertical_cd numeric, num_tert_mo_employee_no numeric, num_tert_vertical_cd numeric);
RESET ROLE;
