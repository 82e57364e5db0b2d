-- Previous references for renewal, endorsement and the services (dbutil.11, 001_DbUtility), over
-- the reference map ins.cnfgtr_trans_map (db/540, new id -> parent id): CNFGTR_GET_PREV_REFNO
-- (GetPrevRefNo) gives the parent, pkg_Get_stat_NewToOld_Number (GetPrevRefNoService) the oldest
-- reference of the chain, and INS.CNFGTR_GET_PREV_REFNO_DTLS (GetLastCompletedTransDetails) the
-- nearest earlier reference whose transaction was saved (ins.cnfgtr_d_all_transactions, db/545)
-- with its date.
SET ROLE ins;

CREATE OR REPLACE FUNCTION ins.cnfgtr_get_prev_refno(p_refno varchar) RETURNS varchar
LANGUAGE sql STABLE AS $$
    SELECT max(txt_parent_id)::varchar FROM ins.cnfgtr_trans_map WHERE txt_new_id = trim(p_refno) $$;

CREATE OR REPLACE FUNCTION ins.pkg_get_stat_newtoold_number(p_refno varchar) RETURNS varchar
LANGUAGE sql STABLE AS $$
    WITH RECURSIVE chain(id, depth) AS (
        SELECT trim(p_refno)::varchar, 0
        UNION ALL
        SELECT m.txt_parent_id, c.depth + 1 FROM chain c JOIN ins.cnfgtr_trans_map m ON m.txt_new_id = c.id
        WHERE m.txt_parent_id IS NOT NULL AND c.depth < 100)
    SELECT id FROM chain WHERE depth > 0 ORDER BY depth DESC LIMIT 1 $$;

CREATE OR REPLACE FUNCTION ins.cnfgtr_get_prev_refno_dtls(i_refno numeric, OUT o_refno numeric, OUT o_date timestamp)
LANGUAGE sql STABLE AS $$
    WITH RECURSIVE chain(id, depth) AS (
        SELECT i_refno::varchar, 0
        UNION ALL
        SELECT m.txt_parent_id, c.depth + 1 FROM chain c JOIN ins.cnfgtr_trans_map m ON m.txt_new_id = c.id
        WHERE m.txt_parent_id IS NOT NULL AND c.depth < 100)
    SELECT t.trans_id::numeric, t.trans_date FROM chain c JOIN ins.cnfgtr_d_all_transactions t ON t.trans_id = c.id
    WHERE c.depth > 0 ORDER BY c.depth LIMIT 1 $$;

RESET ROLE;
