-- Stand-in for the insurer's core system (not the product's own logic): Proc_Uw_Cls_Cond_Excl,
-- which decides the underwriting clause, condition and exclusion elements for a product. It takes
-- dbutil.ExclusionProcess's "node,element;" list and hands each pair back as
-- "node,element,exclude;" with exclude 0 (nothing excluded); o_msg stays empty.
-- Loaded by scripts/db-start.sh after db/.
SET ROLE ins;

CREATE OR REPLACE FUNCTION ins.proc_uw_cls_cond_excl(i_prod_code numeric, i_param varchar,
    OUT o_param varchar, OUT o_msg varchar)
LANGUAGE sql AS $$
    SELECT coalesce(string_agg(pair || ',0;', '' ORDER BY n), '')::varchar, NULL::varchar
    FROM unnest(string_to_array(i_param, ';')) WITH ORDINALITY AS t(pair, n)
    WHERE pair <> '' $$;

RESET ROLE;
