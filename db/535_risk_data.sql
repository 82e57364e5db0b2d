-- A reference's risk data and its working copy, as dbutil (001_DbUtility, dbutil.7/9/10/11 and
-- dbUtilityClass.vb) moves it: the risk grid and the other-details grid, each a main table and a
-- _temp copy that the pages edit (rows per reference, risk serial, block and section). The
-- routines copy main to temp (insert_temp_values, insert_to_temp_from_tab), clear temp
-- (remove_from_temp, Proc_uw_for_uneven_page_unload), clear main (Proc_Pkg_Remove_From_Tab), write
-- temp rows of one reference to main under another (Proc_Pkg_Update_Gen_Prop_Data, one section:
-- Proc_Pkg_Update_Sec_Prop_Data), date the sections (UPDATE_PKG_SECTION_DATE), copy a risk's
-- blocks (COPY_REPEATABLE_BLOCKS), give a block id (GetRiskSerialAtModPkgMB) and keep each
-- reference's risk serial (CNFGTR_GET_RISK_SERIAL, cnfgtr_update_risk_serial).
SET ROLE ins;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_risk_grid_detail (
    num_reference_number numeric, dat_reference_date timestamp, num_risk_serial numeric, blk_id numeric,
    num_section_id numeric, txt_node_indx varchar(50), txt_value varchar(4000), dat_section_date timestamp);
CREATE TABLE IF NOT EXISTS ins.cnfgtr_risk_grid_detail_temp (LIKE ins.cnfgtr_risk_grid_detail);
CREATE TABLE IF NOT EXISTS ins.cnfgtr_otherdtls_grid (LIKE ins.cnfgtr_risk_grid_detail);
CREATE TABLE IF NOT EXISTS ins.cnfgtr_otherdtls_grid_temp (LIKE ins.cnfgtr_risk_grid_detail);

CREATE TABLE IF NOT EXISTS ins.cnfgtr_risk_serial (
    num_reference_number numeric PRIMARY KEY,
    dat_reference_date   timestamp,
    num_risk_serial      numeric NOT NULL
);

-- Copies one reference's rows from one grid table to another (deleting the target's rows of that
-- reference first when p_replace); p_section limits it to one section.
CREATE OR REPLACE FUNCTION ins.cnfgtr_copy_grid(p_from varchar, p_to varchar, p_ref numeric, p_date timestamp,
    p_new_ref numeric, p_new_date timestamp, p_replace boolean, p_section numeric DEFAULT NULL)
RETURNS void LANGUAGE plpgsql AS $$
BEGIN
    IF p_replace THEN
        EXECUTE format('DELETE FROM ins.%I WHERE num_reference_number = $1 AND dat_reference_date = $2
            AND ($3 IS NULL OR num_section_id = $3)', p_to) USING p_new_ref, p_new_date, p_section;
    END IF;
    EXECUTE format('INSERT INTO ins.%I SELECT $3, $4, num_risk_serial, blk_id, num_section_id, txt_node_indx,
        txt_value, dat_section_date FROM ins.%I WHERE num_reference_number = $1 AND dat_reference_date = $2
        AND ($5 IS NULL OR num_section_id = $5)', p_to, p_from) USING p_ref, p_date, p_new_ref, p_new_date, p_section;
END $$;

-- FetchFromMainToTempTable: the working copy starts again from the main rows.
CREATE OR REPLACE FUNCTION ins.insert_temp_values(vreference_no numeric, vreference_date timestamp,
    vmodeofoperation varchar DEFAULT NULL, vendorsementsubtype varchar DEFAULT NULL)
RETURNS void LANGUAGE sql AS $$
    SELECT ins.cnfgtr_copy_grid('cnfgtr_risk_grid_detail', 'cnfgtr_risk_grid_detail_temp', vreference_no, vreference_date, vreference_no, vreference_date, true);
    SELECT ins.cnfgtr_copy_grid('cnfgtr_otherdtls_grid', 'cnfgtr_otherdtls_grid_temp', vreference_no, vreference_date, vreference_no, vreference_date, true);
$$;

-- FetchFromTabToTempForRiskFetch: the risk grid alone.
CREATE OR REPLACE FUNCTION ins.insert_to_temp_from_tab(vreference_no numeric, vreference_date timestamp)
RETURNS void LANGUAGE sql AS $$
    SELECT ins.cnfgtr_copy_grid('cnfgtr_risk_grid_detail', 'cnfgtr_risk_grid_detail_temp', vreference_no, vreference_date, vreference_no, vreference_date, true);
$$;

CREATE OR REPLACE FUNCTION ins.remove_from_temp(vreference_no numeric, vreference_date timestamp, vblock_id numeric)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM ins.cnfgtr_risk_grid_detail_temp WHERE num_reference_number = vreference_no AND dat_reference_date = vreference_date AND blk_id = vblock_id;
    DELETE FROM ins.cnfgtr_otherdtls_grid_temp WHERE num_reference_number = vreference_no AND dat_reference_date = vreference_date AND blk_id = vblock_id;
$$;

CREATE OR REPLACE FUNCTION ins.proc_uw_for_uneven_page_unload(vreference_no numeric, vreference_date timestamp)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM ins.cnfgtr_risk_grid_detail_temp WHERE num_reference_number = vreference_no AND dat_reference_date = vreference_date;
    DELETE FROM ins.cnfgtr_otherdtls_grid_temp WHERE num_reference_number = vreference_no AND dat_reference_date = vreference_date;
$$;

CREATE OR REPLACE FUNCTION ins.proc_pkg_remove_from_tab(vreference_no numeric, vreference_date timestamp, OUT o_msg varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF vreference_no IS NULL THEN o_msg := 'Reference number is required'; RETURN; END IF;
    DELETE FROM ins.cnfgtr_risk_grid_detail WHERE num_reference_number = vreference_no AND dat_reference_date = vreference_date;
    DELETE FROM ins.cnfgtr_otherdtls_grid WHERE num_reference_number = vreference_no AND dat_reference_date = vreference_date;
END $$;

CREATE OR REPLACE FUNCTION ins.proc_pkg_update_sec_prop_data(i_reff_no numeric, i_reff_date timestamp,
    i_fetch_reff_no numeric, i_fetch_reff_date timestamp, i_fetch_section_no numeric, OUT o_msg varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF i_reff_no IS NULL OR i_fetch_reff_no IS NULL THEN o_msg := 'Reference numbers are required'; RETURN; END IF;
    PERFORM ins.cnfgtr_copy_grid('cnfgtr_risk_grid_detail_temp', 'cnfgtr_risk_grid_detail', i_fetch_reff_no, i_fetch_reff_date, i_reff_no, i_reff_date, true, i_fetch_section_no);
    PERFORM ins.cnfgtr_copy_grid('cnfgtr_otherdtls_grid_temp', 'cnfgtr_otherdtls_grid', i_fetch_reff_no, i_fetch_reff_date, i_reff_no, i_reff_date, true, i_fetch_section_no);
END $$;

CREATE OR REPLACE FUNCTION ins.proc_pkg_update_gen_prop_data(i_reff_no numeric, i_reff_date timestamp,
    i_fetch_reff_no numeric, i_fetch_reff_date timestamp, OUT o_msg varchar)
LANGUAGE sql AS $$
    SELECT ins.proc_pkg_update_sec_prop_data(i_reff_no, i_reff_date, i_fetch_reff_no, i_fetch_reff_date, NULL) $$;

CREATE OR REPLACE FUNCTION ins.update_pkg_section_date(i_trans_id_new numeric, i_trans_dt_new timestamp, OUT o_errtxt varchar)
LANGUAGE plpgsql AS $$
DECLARE n integer;
BEGIN
    UPDATE ins.cnfgtr_risk_grid_detail SET dat_section_date = i_trans_dt_new
    WHERE num_reference_number = i_trans_id_new AND dat_reference_date = i_trans_dt_new;
    GET DIAGNOSTICS n = ROW_COUNT;
    UPDATE ins.cnfgtr_otherdtls_grid SET dat_section_date = i_trans_dt_new
    WHERE num_reference_number = i_trans_id_new AND dat_reference_date = i_trans_dt_new;
    IF n = 0 AND NOT FOUND THEN o_errtxt := 'No sections for reference ' || coalesce(i_trans_id_new::text, ''); END IF;
END $$;

-- Copy_Repeatable_Blocks: the blocks of risk RSKSRL under the old reference become risk NEWSRL of
-- the new one in the working copy (its rows of NEWSRL replaced when DOUPDATE is Y).
CREATE OR REPLACE FUNCTION ins.copy_repeatable_blocks(trans_id_old varchar, trans_dt_old timestamp, trans_id_new varchar,
    trans_dt_new timestamp, rsksrl numeric, newsrl numeric, doupdate varchar, mode_of_operation varchar DEFAULT NULL,
    OUT errtxt varchar)
LANGUAGE plpgsql AS $$
DECLARE t text;
BEGIN
    IF trans_id_old IS NULL OR trans_id_new IS NULL OR newsrl IS NULL THEN
        errtxt := 'References and risk serials are required'; RETURN;
    END IF;
    FOREACH t IN ARRAY ARRAY['cnfgtr_risk_grid_detail_temp', 'cnfgtr_otherdtls_grid_temp'] LOOP
        IF upper(doupdate) = 'Y' THEN
            EXECUTE format('DELETE FROM ins.%I WHERE num_reference_number = $1 AND dat_reference_date = $2 AND num_risk_serial = $3', t)
            USING trans_id_new::numeric, trans_dt_new, newsrl;
        END IF;
        EXECUTE format('INSERT INTO ins.%I SELECT $3, $4, $5, blk_id, num_section_id, txt_node_indx, txt_value, dat_section_date
            FROM ins.%I WHERE num_reference_number = $1 AND dat_reference_date = $2 AND num_risk_serial = $6', t, t)
        USING trans_id_old::numeric, trans_dt_old, trans_id_new::numeric, trans_dt_new, newsrl, rsksrl;
    END LOOP;
    INSERT INTO ins.cnfgtr_risk_serial VALUES (trans_id_new::numeric, trans_dt_new, newsrl)
    ON CONFLICT (num_reference_number) DO UPDATE SET num_risk_serial = GREATEST(ins.cnfgtr_risk_serial.num_risk_serial, newsrl);
END $$;

-- GetBlockIDForBlockAddModify: ADD gives the next block id of the new reference's working copy;
-- MODIFY keeps the old block's id when the old reference has that block.
CREATE OR REPLACE FUNCTION ins.getriskserialatmodpkgmb(i_trans_id_old numeric, i_trans_dt_old timestamp,
    i_trans_id_new numeric, i_trans_dt_new timestamp, i_add_mod_flag varchar, i_old_blk_id numeric,
    OUT o_new_blk_id numeric, OUT o_errtxt varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF upper(i_add_mod_flag) = 'ADD' THEN
        SELECT coalesce(max(blk_id), 0) + 1 INTO o_new_blk_id FROM (
            SELECT blk_id FROM ins.cnfgtr_risk_grid_detail_temp WHERE num_reference_number = i_trans_id_new AND dat_reference_date = i_trans_dt_new
            UNION ALL
            SELECT blk_id FROM ins.cnfgtr_otherdtls_grid_temp WHERE num_reference_number = i_trans_id_new AND dat_reference_date = i_trans_dt_new) b;
    ELSIF upper(i_add_mod_flag) = 'MODIFY' THEN
        IF EXISTS (SELECT FROM ins.cnfgtr_risk_grid_detail WHERE num_reference_number = i_trans_id_old
                   AND dat_reference_date = i_trans_dt_old AND blk_id = i_old_blk_id) THEN
            o_new_blk_id := i_old_blk_id;
        ELSE
            o_errtxt := 'Block ' || coalesce(i_old_blk_id::text, '') || ' not found';
        END IF;
    ELSE
        o_errtxt := 'Unknown flag ' || coalesce(i_add_mod_flag, '');
    END IF;
END $$;

-- getRiskSerial: the reference's risk serial (0 for a reference with none yet, a fresh one).
CREATE OR REPLACE FUNCTION ins.cnfgtr_get_risk_serial(num_reference_number numeric, dat_reference_date timestamp,
    OUT e_msg varchar, OUT result numeric)
LANGUAGE sql AS $$
    SELECT NULL::varchar, coalesce((SELECT s.num_risk_serial FROM ins.cnfgtr_risk_serial s
        WHERE s.num_reference_number = cnfgtr_get_risk_serial.num_reference_number), 0) $$;

-- updateRiskSerial: the new reference carries on from the old reference's risk serial.
CREATE OR REPLACE FUNCTION ins.cnfgtr_update_risk_serial(num_reference_number numeric, num_reference_number_old numeric,
    dat_reference_date timestamp, OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$
DECLARE ref numeric := num_reference_number;
BEGIN
    SELECT coalesce(max(s.num_risk_serial), 0) INTO result FROM ins.cnfgtr_risk_serial s
    WHERE s.num_reference_number IN (ref, num_reference_number_old);
    INSERT INTO ins.cnfgtr_risk_serial AS s VALUES (ref, dat_reference_date, result)
    ON CONFLICT ON CONSTRAINT cnfgtr_risk_serial_pkey DO UPDATE SET num_risk_serial = EXCLUDED.num_risk_serial;
END $$;

RESET ROLE;
