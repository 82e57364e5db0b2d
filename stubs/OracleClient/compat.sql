-- Stand-in for Oracle over PostgreSQL: Oracle-compatible helper objects that orafce lacks and the
-- Back end's SQL needs. Loaded by scripts/db-start.sh into database conf after orafce.

-- DECODE over a NUMBER with integer search values, e.g. PaySlipService's
-- "DECODE(M.Num_Payer_Type, 1, 'Customer', 2, 'Intermediary', 'NA')" and DataAccessClass's
-- "decode(NUM_IS_RESTRICTED_TRANS,1,'Y',0,'N','','N')": orafce's decode wants the expression and
-- the search values of one type. The search values are integer here so that these win only
-- where orafce's do not apply. As in Oracle, a NULL search value matches a NULL expression.
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, text)
RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 END $$;
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, text, text)
RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 ELSE $4 END $$;
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, text, integer, text)
RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 WHEN $1 IS NOT DISTINCT FROM $4 THEN $5 END $$;
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, text, integer, text, text)
RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 WHEN $1 IS NOT DISTINCT FROM $4 THEN $5 ELSE $6 END $$;
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, text, integer, text, integer, text)
RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 WHEN $1 IS NOT DISTINCT FROM $4 THEN $5
                WHEN $1 IS NOT DISTINCT FROM $6 THEN $7 END $$;

-- TO_CHAR of a text is that text (AuthenticationBL's "to_char((select to_char(sysdate,...) from
-- dual))"); PostgreSQL has no one-argument to_char for text.
CREATE OR REPLACE FUNCTION public.to_char(text)
RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
