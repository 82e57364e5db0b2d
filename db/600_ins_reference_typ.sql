-- The transaction reference object type INS.REFERENCE_TYP that the OO4O paths pass between their
-- calls (dbutil.GetReferenceType, SaveType, FetchType, FetchData), and CNFGTR_GET_REFERENCE_TYP,
-- which gives a product's module a new reference with the status asked for.
SET ROLE ins;
DO $$ BEGIN
    IF to_regtype('ins.reference_typ') IS NULL THEN
        CREATE TYPE ins.reference_typ AS (reference_num numeric, reference_date timestamp, cnfgtr_status varchar(50));
    END IF;
END $$;
CREATE SEQUENCE IF NOT EXISTS ins.cnfgtr_reference_typ_seq;

CREATE OR REPLACE FUNCTION ins.cnfgtr_get_reference_typ(product_index varchar, module_id varchar, status varchar,
    OUT reference_in ins.reference_typ, OUT e_msg varchar)
LANGUAGE plpgsql AS $$
BEGIN
    IF coalesce(product_index, '') = '' OR coalesce(module_id, '') = '' THEN
        e_msg := 'Product index and module are required';
        RETURN;
    END IF;
    reference_in := ROW(nextval('ins.cnfgtr_reference_typ_seq'), date_trunc('day', localtimestamp), status)::ins.reference_typ;
END $$;
RESET ROLE;
