-- Test rows for the example host's pages (loaded by ExampleHost as postgres, run as user ins).
CREATE SCHEMA IF NOT EXISTS t_web_pkg AUTHORIZATION ins;
SET ROLE ins;
DELETE FROM ins.gen_message_structure WHERE num_message_id = 9601;
INSERT INTO ins.gen_message_structure (txt_message_heading, txt_message, txt_alert, txt_severity_level, num_message_id, num_product_code)
    VALUES ('Limit', 'Amount [@%] over [@%]', 'Y', '2', 9601, 11);

DELETE FROM ins.cnfgtr_man_sys_reject_dtls WHERE txt_reject_user_id = 'webuser1';

DELETE FROM cnfgtr_grp_user WHERE userid LIKE 'web_ado_%';
INSERT INTO cnfgtr_grp_user (userid, grpid) VALUES ('web_ado_1', 'WEBGRP'), ('web_ado_2', NULL);

-- The OO4O pages' database routines (a test package as schema t_web_pkg, and FN_FETCH_WEB).
CREATE TABLE IF NOT EXISTS t_web_pkg.item (id numeric, name varchar(50));
DELETE FROM t_web_pkg.item;
INSERT INTO t_web_pkg.item VALUES (1, 'one'), (2, 'two'), (3, 'three');
CREATE TABLE IF NOT EXISTS t_web_pkg.saved_ref (ref ins.reference_typ);
DELETE FROM cnfgtr_grp_user WHERE userid LIKE 'web_inproc_%';
DELETE FROM t_web_pkg.saved_ref;

CREATE OR REPLACE FUNCTION t_web_pkg.returndata(p_min numeric, OUT p_cur refcursor)
LANGUAGE plpgsql AS $$ BEGIN OPEN p_cur FOR SELECT id, name FROM t_web_pkg.item WHERE id >= p_min ORDER BY id; END $$;

CREATE OR REPLACE FUNCTION t_web_pkg.add_group(p_user varchar, p_group varchar, OUT o_msg varchar, OUT o_count numeric)
LANGUAGE plpgsql AS $$ BEGIN
    INSERT INTO cnfgtr_grp_user (userid, grpid) VALUES (p_user, p_group);
    o_msg := 'added ' || p_user;
    SELECT count(*) INTO o_count FROM cnfgtr_grp_user WHERE userid = p_user;
END $$;

CREATE OR REPLACE FUNCTION t_web_pkg.save_ref(typeval_in ins.reference_typ, OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$ BEGIN
    INSERT INTO t_web_pkg.saved_ref VALUES (typeval_in);
    e_msg := 'saved'; result := 1;
END $$;

CREATE OR REPLACE FUNCTION t_web_pkg.fetch_ref(OUT typeval_out ins.reference_typ, reference_in ins.reference_typ, OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$ BEGIN
    typeval_out := (SELECT s.ref FROM t_web_pkg.saved_ref s WHERE (s.ref).reference_num = reference_in.reference_num);
    result := CASE WHEN typeval_out IS NULL THEN 0 ELSE 1 END;
END $$;

CREATE OR REPLACE FUNCTION ins.fn_fetch_web(OUT ntab ins.reference_typ[], reference_in ins.reference_typ, OUT retcount numeric, OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$ BEGIN
    SELECT array_agg(s.ref) INTO ntab FROM t_web_pkg.saved_ref s WHERE (s.ref).reference_num = reference_in.reference_num;
    retcount := coalesce(cardinality(ntab), 0); result := 1;
END $$;
RESET ROLE;

-- The ...Temp forms' page (temp.ashx): risk 1 of reference 96501 in the working copy, and a raised
-- request 96502 to forward.
SET ROLE ins;
DELETE FROM ins.cnfgtr_risk_grid_detail_temp WHERE num_reference_number = 96501;
INSERT INTO ins.cnfgtr_risk_grid_detail_temp (num_reference_number, dat_reference_date, num_risk_serial, blk_id, num_section_id, txt_node_indx, txt_value)
    VALUES (96501, current_date, 1, 1, 1, 'N1', 'risk one');
DELETE FROM ins.cnfgtr_request WHERE requestid = 96502;
INSERT INTO ins.cnfgtr_request (requestid, trans_no, request_status) VALUES (96502, '96501', 'R');
RESET ROLE;

-- ReturnReference's page (ref.ashx): an object table of t_web_pkg.ref_obj with the row of reference 96601.
SET ROLE ins;
DO $$ BEGIN
    IF to_regtype('t_web_pkg.ref_obj') IS NULL THEN
        CREATE TYPE t_web_pkg.ref_obj AS (reference ins.reference_typ, note varchar(50));
    END IF;
END $$;
CREATE TABLE IF NOT EXISTS t_web_pkg.ref_tab OF t_web_pkg.ref_obj;
DELETE FROM t_web_pkg.ref_tab;
INSERT INTO t_web_pkg.ref_tab VALUES (ROW(96601, current_date, 'NEW')::ins.reference_typ, 'web ref'),
    (ROW(96602, current_date, 'NEW')::ins.reference_typ, 'other ref');
RESET ROLE;
