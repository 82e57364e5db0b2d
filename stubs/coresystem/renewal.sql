-- Stand-ins for the insurer's core system (not the product's own logic), for dbutil.11's renewal
-- helpers: INS.RENEWAL_AGE_CALCULATE (UpdateAgeThirdGridRenewal: the insured ages of a renewed
-- reference) and INS.PROC_UPDATE_ThirdGridData (UpdateThirdGridDataInRenewal: the renewed grid
-- data). The core system's calculations are not rebuilt: both take the inputs and change nothing;
-- their callers read no output. Loaded by scripts/db-start.sh after db/.
SET ROLE ins;

CREATE OR REPLACE FUNCTION ins.renewal_age_calculate(vreference_no numeric, vreference_date timestamp,
    vblkid numeric, vmodeofoperation varchar, visupdatetab numeric)
RETURNS void LANGUAGE sql AS $$ SELECT $$;

CREATE OR REPLACE FUNCTION ins.proc_update_thirdgriddata(vreff_no numeric, vreff_date timestamp, vproductcode varchar)
RETURNS void LANGUAGE sql AS $$ SELECT $$;

RESET ROLE;
