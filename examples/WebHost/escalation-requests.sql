-- Sample data for the escalation page (escalate.ashx; the WebHost tests load it too): group
-- ESC_UW escalates (NUM_MULTIPLE_PARENT 1; rule: workflow EscalationWorkflow, 2 days after the
-- request) to its parent group ESC_MANAGER, whose user esc_manager has a mail address; two
-- requests of ESC_UW in office 9610 wait for approval since two days ago. Run as postgres or ins;
-- running it again puts the requests back as they were.
SET ROLE confsys;
DELETE FROM confsys.cnfgtr_grp_mstr WHERE grpname IN ('ESC_UW', 'ESC_MANAGER');
INSERT INTO confsys.cnfgtr_grp_mstr (grpid, grpname, num_multiple_parent) VALUES ('ESC_UW', 'ESC_UW', 1), ('ESC_MANAGER', 'ESC_MANAGER', 0);
DELETE FROM confsys.workflow_escalation_rules WHERE txt_group_name = 'ESC_UW';
INSERT INTO confsys.workflow_escalation_rules (txt_group_name, txt_workflow_name, txt_mail_day, num_day_before_escalation)
    VALUES ('ESC_UW', 'EscalationWorkflow', '2', 2);
DELETE FROM confsys.cnfgtr_multiple_parent WHERE child_name = 'ESC_UW';
INSERT INTO confsys.cnfgtr_multiple_parent (child_name, parent_name, priority) VALUES ('ESC_UW', 'ESC_MANAGER', 1);
DELETE FROM confsys.cnfgtr_user_dtls WHERE userid = 'esc_manager';
INSERT INTO confsys.cnfgtr_user_dtls (userid, username, txt_email) VALUES ('esc_manager', 'Escalation Manager', 'esc.manager@insurer.test');
DELETE FROM confsys.cnfgtr_grp_user WHERE userid = 'esc_manager';
INSERT INTO confsys.cnfgtr_grp_user (grpid, userid) VALUES ('ESC_MANAGER', 'esc_manager');
RESET ROLE;

SET ROLE ins;
DELETE FROM ins.cnfgtr_request WHERE requestid IN (961001, 961002);
INSERT INTO ins.cnfgtr_request (requestid, trans_no, trans_date, office_code, userid, grpid, remarks, request_status)
    VALUES (961001, '96100101', current_date - 2, 9610, 'esc_uw', 'ESC_UW', 'Sum insured above the limit', 'I'),
           (961002, '96100102', current_date - 2, 9610, 'esc_uw', 'ESC_UW', 'Discount above the limit', 'I');
DELETE FROM ins.workflow_escalation_dtls WHERE requestid IN (961001, 961002);
DELETE FROM ins.cnfgtr_holiday_mstr WHERE office_code = 9610;
RESET ROLE;
