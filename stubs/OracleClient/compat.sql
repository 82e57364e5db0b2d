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

-- TO_CHAR of a character value gives the value itself in Oracle, e.g. GetWorkFlowPolicyLOV's
-- "C.TXT_LINK_ID = to_char(A.NUM_REFERENCE_NUMBER)" over a varchar reference number.
CREATE OR REPLACE FUNCTION public.to_char(varchar)
RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1::text $$;
-- Oracle matches a DATE with LIKE through its text, e.g. GetWorkFlowPolicyLOV's
-- "A.DAT_REFERENCE_DATE LIKE '...%'".
CREATE OR REPLACE FUNCTION public.ora_timestamp_like(timestamp, text)
RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT oracle.to_char($1) LIKE $2 $$;
DO $$
BEGIN
  IF NOT EXISTS (SELECT FROM pg_operator WHERE oprname = '~~' AND oprleft = 'timestamp'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR public.~~ (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = public.ora_timestamp_like);
  END IF;
END $$;
-- TO_DATE of a DATE reads it back through its text in Oracle, e.g. the notification inbox's
-- "TO_DATE(DT_NOTIFICATION_DATE,'DD/MM/YYYY')": the date cut to what the mask holds.
CREATE OR REPLACE FUNCTION public.to_date(timestamp, text)
RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT oracle.to_date(pg_catalog.to_char($1, $2), $2) $$;
-- Oracle's TRIM also takes a number (its text, which arithmetic reads back as a number), e.g. the
-- sums "TRIM (DECODE (e.basevalue, NULL, 0, e.basevalue)) + TRIM (...)" of ClsCoverntQuataReport;
-- PostgreSQL's TRIM takes text alone. The stub's rewriter sends TRIM( here.
CREATE OR REPLACE FUNCTION public.ora_trim(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT btrim($1) $$;
CREATE OR REPLACE FUNCTION public.ora_trim(numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
-- Oracle compares a NUMBER with a character column as numbers and matches a NUMBER with LIKE
-- through its text, e.g. GetWorkFlowPolicyLOV's "A.NUM_REFERENCE_NUMBER = B.TRANS_ID" and
-- "A.NUM_REFERENCE_NUMBER LIKE '...%'", cfGetWorkflowPropDetails' "T1.TXT_LINK_ID =
-- T2.NUM_REFERENCE_NUMBER". The character side is varchar on the left and text on the right, so
-- that a quoted literal beside a column ('x') still takes that column's own = .
CREATE OR REPLACE FUNCTION public.ora_num_eq_text(numeric, varchar)
RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 = CAST($2 AS numeric) $$;
CREATE OR REPLACE FUNCTION public.ora_text_eq_num(text, numeric)
RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT CAST($1 AS numeric) = $2 $$;
CREATE OR REPLACE FUNCTION public.ora_num_like(numeric, text)
RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT CAST($1 AS text) LIKE $2 $$;
DO $$
BEGIN
  IF NOT EXISTS (SELECT FROM pg_operator WHERE oprname = '=' AND oprleft = 'numeric'::regtype AND oprright = 'varchar'::regtype) THEN
    CREATE OPERATOR public.= (LEFTARG = numeric, RIGHTARG = varchar, FUNCTION = public.ora_num_eq_text);
  END IF;
  IF NOT EXISTS (SELECT FROM pg_operator WHERE oprname = '=' AND oprleft = 'text'::regtype AND oprright = 'numeric'::regtype) THEN
    CREATE OPERATOR public.= (LEFTARG = text, RIGHTARG = numeric, FUNCTION = public.ora_text_eq_num);
  END IF;
  IF NOT EXISTS (SELECT FROM pg_operator WHERE oprname = '~~' AND oprleft = 'numeric'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR public.~~ (LEFTARG = numeric, RIGHTARG = text, FUNCTION = public.ora_num_like);
  END IF;
END $$;
-- TO_CHAR of a text is that text (AuthenticationBL's "to_char((select to_char(sysdate,...) from
-- dual))"); PostgreSQL has no one-argument to_char for text.
CREATE OR REPLACE FUNCTION public.to_char(text)
RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
-- Oracle's || takes NULL as empty text and gives NULL only when the result is empty, e.g.
-- ClsCoverntQuataReport's "e.electrical || '/-'", "/-" for a null amount. These have the argument
-- types of pg_catalog's || for text, so they stand in its place (public comes first in the path).
CREATE OR REPLACE FUNCTION public.ora_concat(text, text) RETURNS text LANGUAGE sql STABLE AS $$ SELECT nullif(concat($1, $2), '') $$;
CREATE OR REPLACE FUNCTION public.ora_concat(anynonarray, text) RETURNS text LANGUAGE sql STABLE AS $$ SELECT nullif(concat($1, $2), '') $$;
CREATE OR REPLACE FUNCTION public.ora_concat(text, anynonarray) RETURNS text LANGUAGE sql STABLE AS $$ SELECT nullif(concat($1, $2), '') $$;
DO $$
DECLARE t text[];
BEGIN
  FOREACH t SLICE 1 IN ARRAY ARRAY[['text', 'text'], ['anynonarray', 'text'], ['text', 'anynonarray']] LOOP
    IF NOT EXISTS (SELECT FROM pg_operator WHERE oprname = '||' AND oprnamespace = 'public'::regnamespace
                   AND oprleft = t[1]::regtype AND oprright = t[2]::regtype) THEN
      EXECUTE format('CREATE OPERATOR public.|| (LEFTARG = %s, RIGHTARG = %s, FUNCTION = public.ora_concat)', t[1], t[2]);
    END IF;
  END LOOP;
END $$;
