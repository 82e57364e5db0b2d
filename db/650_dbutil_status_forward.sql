-- The transaction status and the request forward that dbutil (001_DbUtility, dbutil.8) calls on an
-- OO4O database: CNFGTR_UPDATE_STATUS (UpdateStatus) sets the status and repeat count of the
-- reference's transaction in the register ins.cnfgtr_d_all_transactions (db/410), returning 1, or
-- 0 with a message when the reference has no transaction; CNFGTR_REQUEST_FORCE_FORWARD
-- (RequestForceForward) forwards a request of ins.cnfgtr_request (db/410) into approval (status
-- 'I'), with a message when there is no such request.
SET ROLE ins;

CREATE OR REPLACE FUNCTION ins.cnfgtr_update_status(repeat numeric, newstatus varchar, reference_var ins.reference_typ,
    OUT e_msg varchar, OUT result numeric)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE ins.cnfgtr_d_all_transactions SET status = newstatus, num_repeat = repeat
    WHERE trans_id = (reference_var).reference_num::varchar;
    IF FOUND THEN
        result := 1;
    ELSE
        e_msg := 'No transaction for reference ' || coalesce((reference_var).reference_num::varchar, '');
        result := 0;
    END IF;
END $$;

CREATE OR REPLACE FUNCTION ins.cnfgtr_request_force_forward(reqid varchar, OUT errortext varchar)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE ins.cnfgtr_request SET request_status = 'I' WHERE requestid = reqid::numeric;
    IF NOT FOUND THEN errortext := 'No request ' || coalesce(reqid, ''); END IF;
END $$;

RESET ROLE;
