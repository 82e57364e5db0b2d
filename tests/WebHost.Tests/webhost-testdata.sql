-- Test rows for the example host's pages (loaded by ExampleHost as user ins). The message and
-- rejection tables are made here only if db/ has not made them.
CREATE TABLE IF NOT EXISTS ins.gen_message_structure (txt_message_heading varchar(100), txt_message varchar(500),
    txt_alert varchar(10), txt_severity_level varchar(10), num_message_id numeric, num_product_code numeric,
    txt_prod_node_datatype varchar(50), txt_form_name varchar(100), txt_ex_type varchar(200));
DELETE FROM ins.gen_message_structure WHERE num_message_id = 9601;
INSERT INTO ins.gen_message_structure (txt_message_heading, txt_message, txt_alert, txt_severity_level, num_message_id, num_product_code)
    VALUES ('Limit', 'Amount [@%] over [@%]', 'Y', '2', 9601, 11);

CREATE TABLE IF NOT EXISTS ins.cnfgtr_man_sys_reject_dtls (txt_map_proposal varchar(100), txt_transaction_type varchar(100),
    num_reject_code numeric, txt_reject_desc varchar(4000), dat_reject_date timestamp, txt_reject_user_id varchar(50),
    num_insert_trans_id numeric, dat_insert_date timestamp, txt_reject_remarks varchar(4000), txt_reject_type varchar(50),
    num_reference_number numeric, txt_navigation_path varchar(500), dat_reject_close_date timestamp,
    txt_reject_close_user_id varchar(50), num_modify_trans_id numeric, dat_modify_date timestamp);
DELETE FROM ins.cnfgtr_man_sys_reject_dtls WHERE txt_reject_user_id = 'webuser1';

DELETE FROM cnfgtr_grp_user WHERE userid LIKE 'web_ado_%';
INSERT INTO cnfgtr_grp_user (userid, grpid) VALUES ('web_ado_1', 'WEBGRP'), ('web_ado_2', NULL);
