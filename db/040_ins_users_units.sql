-- The user groups (CONFSYS.CNFGTR_GRP_USER) that LOGON.ClsLogin.GetUserRole (002) reads a user's
-- role from, reached unqualified through a public synonym as in Oracle (here a view in public),
-- and the unit definitions that UnitDefinition.UdTypes (002) rounds currency amounts with.
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_grp_user (grpid varchar(50), userid varchar(50));
RESET ROLE;
CREATE OR REPLACE VIEW public.cnfgtr_grp_user AS SELECT * FROM confsys.cnfgtr_grp_user;
GRANT ALL ON public.cnfgtr_grp_user TO ins, reins, confsys;

SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.cnfgtr_udtype_mstr (txt_udtype_code varchar(10), num_decimal_places numeric,
    dat_start_date timestamp, dat_end_date timestamp);
RESET ROLE;
