-- Approval escalation (GeneralService.EscalateApprovalDefinition -> MessageUtility, and
-- EscalationService): a group of CONFSYS.CNFGTR_GRP_MSTR with NUM_MULTIPLE_PARENT 1 has a rule
-- (the workflow type of WorkFlowForApprovalMechanism that gives the groups to escalate to, the days
-- after the request or its last escalation on which to escalate, comma-separated) and its parent
-- groups by priority (CNFGTR_MULTIPLE_PARENT, child names upper case as
-- DataAccessClass.getEscalationParentDetail looks them up). Each escalation is a row of
-- WORKFLOW_ESCALATION_DTLS; an office's holidays (CNFGTR_HOLIDAY_MSTR) move the escalation day on.
-- The requests are INS.CNFGTR_REQUEST (db/410).
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.workflow_escalation_rules (txt_group_name varchar(200), txt_workflow_name varchar(200),
    txt_mail_day varchar(100), num_day_before_escalation numeric);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_multiple_parent (child_name varchar(200), parent_name varchar(200), priority numeric);
RESET ROLE;

SET ROLE ins;
-- MessageUtility writes the escalation's dates as 'DD/MM/YYYY' texts, which Oracle reads as DATEs
-- by its date format; PostgreSQL reads such a text month first. The stand-in keeps them as
-- 'YYYY-MM-DD' texts, which order (MAX) as the dates do and read back as the same dates.
CREATE TABLE IF NOT EXISTS ins.workflow_escalation_dtls (requestid numeric, txt_workflow_guid varchar(50),
    txt_child_group varchar(200), txt_escalate_group varchar(200), dat_escalate_date varchar(10), dat_insert_date varchar(10));
CREATE OR REPLACE FUNCTION ins.workflow_escalation_dtls_dates() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    NEW.dat_escalate_date := pg_catalog.to_char(pg_catalog.to_date(NEW.dat_escalate_date, 'DD/MM/YYYY'), 'YYYY-MM-DD');
    NEW.dat_insert_date := pg_catalog.to_char(pg_catalog.to_date(NEW.dat_insert_date, 'DD/MM/YYYY'), 'YYYY-MM-DD');
    RETURN NEW;
END $$;
CREATE OR REPLACE TRIGGER workflow_escalation_dtls_dates BEFORE INSERT ON ins.workflow_escalation_dtls
    FOR EACH ROW EXECUTE FUNCTION ins.workflow_escalation_dtls_dates();
CREATE TABLE IF NOT EXISTS ins.cnfgtr_holiday_mstr (office_code numeric, holiday timestamp);
RESET ROLE;
