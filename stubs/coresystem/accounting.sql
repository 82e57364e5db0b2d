-- Stand-ins for the insurer's core system (not the product's own logic): the accounting, premium
-- and ledger routines that dbutil (001_DbUtility, dbutil.6/7/11 and DbUtilityClass.2) hands a
-- reference to. The core system's figures are not computed: each takes the inputs its caller binds,
-- refuses a call without a reference number (its message in o_msg), and otherwise returns no
-- message and a return value of 0 (PROC_UW_CALC_CANC_ENDT_PREMIUM: a premium balance of 0).
-- Loaded by scripts/db-start.sh after db/.
SET ROLE ins;

-- InsertACData, finalized transactions; InsertACDataTemp (OO4O) passes the first 25 by position.
CREATE OR REPLACE FUNCTION ins.proc_uw_populate_ac_data_call(i_reff_no numeric, i_reff_date timestamp,
    i_fetch_ref_no numeric, i_fetch_ref_date timestamp, i_fetch_mode numeric, i_policy_no varchar, i_endt_number varchar,
    i_dept_code numeric, i_prod_code numeric, i_area_off_cd varchar, i_customer_id varchar, i_prop_status varchar,
    i_net_prem numeric, i_ser_tax numeric, i_stamp_duty numeric, i_erf_amount numeric, i_commision numeric,
    i_intermediary_cd varchar, i_transferfees numeric, i_payercustid varchar, i_user_group varchar, i_totalsi numeric,
    i_endorsementsi numeric, i_trans_id numeric, i_trans_date timestamp, i_modeofoperation varchar DEFAULT NULL,
    i_ismultiblock numeric DEFAULT NULL, i_productindex varchar DEFAULT NULL, OUT o_msg varchar)
LANGUAGE sql AS $$ SELECT CASE WHEN i_reff_no IS NULL THEN 'Reference number is required' END::varchar $$;

-- InsertACData, transactions not yet finalized (InsertACData4TempToTabDataTransfer).
CREATE OR REPLACE FUNCTION ins.update_proposal_data(i_reff_no numeric, i_reff_date timestamp, i_fetch_ref_no numeric,
    i_fetch_ref_date timestamp, i_fetch_mode numeric, i_totalsi numeric, i_endorsementsi numeric, i_trans_id numeric,
    i_trans_date timestamp, i_isfinalizetrans numeric, i_product_code numeric, OUT o_flag varchar, OUT o_msg varchar)
LANGUAGE sql AS $$ SELECT NULL::varchar, CASE WHEN i_reff_no IS NULL THEN 'Reference number is required' END::varchar $$;

-- InsertCancellationData.
CREATE OR REPLACE FUNCTION ins.proc_uw_calc_canc_endt_premium(i_reff_no numeric, i_reff_date timestamp, i_rate numeric,
    i_fetch_reff_no numeric, i_fetch_reff_date timestamp, OUT o_retval numeric, OUT o_msg varchar)
LANGUAGE sql AS $$ SELECT 0::numeric, CASE WHEN i_reff_no IS NULL THEN 'Reference number is required' END::varchar $$;

-- InsertCancellationData_Temp (the reference alone).
CREATE OR REPLACE FUNCTION ins.proc_uw_calc_canc_endt_premium(i_ref_no numeric, i_ref_date timestamp, i_rate numeric,
    OUT o_retval numeric, OUT o_msg varchar)
LANGUAGE sql AS $$ SELECT 0::numeric, CASE WHEN i_ref_no IS NULL THEN 'Reference number is required' END::varchar $$;

-- InsertCoverwiseLED (o_msg is bound as the return value) and InsertCoverwiseLEDTemp.
CREATE OR REPLACE FUNCTION ins.proc_update_coverwise_led(i_ref_no numeric, i_ref_date timestamp,
    OUT o_retval numeric, OUT o_msg varchar)
LANGUAGE sql AS $$ SELECT CASE WHEN i_ref_no IS NULL THEN -1 ELSE 0 END::numeric,
    CASE WHEN i_ref_no IS NULL THEN 'Reference number is required' END::varchar $$;

-- SectionWiseCoverLDApportionment.
CREATE OR REPLACE FUNCTION ins.proc_update_coverwise_led_sec(i_reff_number numeric, i_reff_date timestamp,
    i_sec_number numeric, i_trans_id numeric, i_trans_date timestamp, OUT o_retval numeric, OUT o_msg varchar)
LANGUAGE sql AS $$ SELECT CASE WHEN i_reff_number IS NULL THEN -1 ELSE 0 END::numeric,
    CASE WHEN i_reff_number IS NULL THEN 'Reference number is required' END::varchar $$;

RESET ROLE;
