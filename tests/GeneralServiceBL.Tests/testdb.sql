-- Rows for the GeneralServiceBL tests (loaded by TestDatabase as user ins).

DELETE FROM cnfgtr_user_mstr WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_user_mstr (userid, upassword) VALUES ('GSBL_TEST', 'Secret#1');
DELETE FROM cnfgtr_grp_user WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_grp_user VALUES ('UW_APPROVER', 'GSBL_TEST');
DELETE FROM ins.cnfgtr_udtype_mstr WHERE txt_udtype_code = 'F00006';
INSERT INTO ins.cnfgtr_udtype_mstr VALUES ('F00006', 2, DATE '2000-01-01', NULL);

-- G19 fixed-page buttons
DELETE FROM confsys.cnfgtr_fixed_page_btn_disable WHERE product_code = 'T19';
INSERT INTO confsys.cnfgtr_fixed_page_btn_disable VALUES ('T19', 'SAVE', 'NEW', 'NONE', NULL, 'PROPOSAL'),
    ('T19', 'SAVE', 'ENDT', 'EXT', 'E01', 'PROPOSAL');
