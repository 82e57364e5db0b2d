-- Test rows and routines for the DataObjectClass tests (loaded by TestDatabase as user ins).
DROP TABLE IF EXISTS ins.t_dbu_item CASCADE;
CREATE TABLE ins.t_dbu_item (id numeric, name varchar(50), created timestamp);
INSERT INTO ins.t_dbu_item VALUES (1, 'one', now()), (2, 'two', now()), (3, 'three', now());

CREATE OR REPLACE FUNCTION ins.t_dbu_outputs(p_id numeric, INOUT io_text varchar, OUT o_name varchar, OUT o_clob text, OUT o_none varchar)
LANGUAGE sql AS $$ SELECT io_text || '!', (SELECT name FROM ins.t_dbu_item WHERE id = p_id), repeat('x', 5000), NULL::varchar $$;

CREATE OR REPLACE FUNCTION ins.t_dbu_count(p_min numeric) RETURNS numeric
LANGUAGE sql AS $$ SELECT count(*)::numeric FROM ins.t_dbu_item WHERE id >= p_min $$;

CREATE OR REPLACE FUNCTION ins.t_dbu_items(p_min numeric DEFAULT 0) RETURNS SETOF ins.t_dbu_item
LANGUAGE sql AS $$ SELECT * FROM ins.t_dbu_item WHERE id >= p_min ORDER BY id $$;

CREATE OR REPLACE FUNCTION ins.t_dbu_cursor(p_min numeric, OUT o_cur refcursor)
LANGUAGE plpgsql AS $$ BEGIN OPEN o_cur FOR SELECT id, name FROM ins.t_dbu_item WHERE id >= p_min ORDER BY id; END $$;
