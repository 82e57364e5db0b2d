-- Rows for the GeneralServiceBL tests (loaded by TestDatabase as user ins).

DELETE FROM cnfgtr_user_mstr WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_user_mstr (userid, upassword) VALUES ('GSBL_TEST', 'Secret#1');
DELETE FROM cnfgtr_grp_user WHERE userid = 'GSBL_TEST';
INSERT INTO cnfgtr_grp_user VALUES ('UW_APPROVER', 'GSBL_TEST');
DELETE FROM ins.cnfgtr_udtype_mstr WHERE txt_udtype_code = 'F00006';
INSERT INTO ins.cnfgtr_udtype_mstr VALUES ('F00006', 2, DATE '2000-01-01', NULL);

-- The GeneralService jobs (sign-in, checks, batch services, logging): what earlier runs left goes,
-- a batch user (active, valid today), and sections: GSBL_SECTION privileged to the group
-- UW_APPROVER, GSBL_DIRECT a direct product, GSBL_BARRED barred for the group, GSBL_OTHER
-- privileged to another group.
DELETE FROM ins.service_user_auth WHERE txt_user_id LIKE 'GSBL%';
DELETE FROM ins.cnfgtr_user_log WHERE userid LIKE 'GSBL%';
DELETE FROM ins.batch_service_auth WHERE txt_batch_id LIKE 'GSBL%';
DELETE FROM cnfgtr_user_mstr WHERE userid = 'GSBL_BATCHUSR';
INSERT INTO cnfgtr_user_mstr (userid, upassword, startdate, enddate, status)
    VALUES ('GSBL_BATCHUSR', NULL, DATE '2000-01-01', DATE '2999-12-31', 'Active');
DELETE FROM confsys.cnfgtr_node_mstr WHERE nodeindx BETWEEN 9101 AND 9104;
DELETE FROM confsys.cnfgtr_priv_grp WHERE priv_indx BETWEEN 9101 AND 9104;
DELETE FROM confsys.cnfgtr_mod_node_map WHERE nodeindx BETWEEN 9101 AND 9104;
DELETE FROM confsys.cnfgtr_dir_prod_map WHERE nodeindx BETWEEN 9101 AND 9104;
DELETE FROM confsys.cnfgtr_priv_grp_prod_mop WHERE prodindx BETWEEN 9101 AND 9104;
INSERT INTO confsys.cnfgtr_node_mstr VALUES (9101, 'GSBL_SECTION'), (9102, 'GSBL_DIRECT'), (9103, 'GSBL_BARRED'), (9104, 'GSBL_OTHER');
INSERT INTO confsys.cnfgtr_priv_grp VALUES ('UW_APPROVER', 9101, 'P'), ('UW_APPROVER', 9102, 'P'), ('UW_APPROVER', 9103, 'P'), ('UW_MAKER', 9104, 'P');
INSERT INTO confsys.cnfgtr_mod_node_map VALUES (9101, 1), (9102, 1), (9103, 1), (9104, 1);
INSERT INTO confsys.cnfgtr_dir_prod_map VALUES (9102);
INSERT INTO confsys.cnfgtr_priv_grp_prod_mop VALUES ('UW_APPROVER', 9103);
