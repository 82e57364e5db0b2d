-- The configurator's product tree and its lists of values, as CONFSYS objects that the code
-- reaches qualified and unqualified (Oracle's public synonyms, here views in public):
--   CNFGTR_NODE_MSTR   a node's index (7 characters), name and caption; the caption of a
--                      product's top node is the product's name in ClsCoverntQuataReport (002)
--   CNFGTR_NODE_MAP    a node's parent (none for a product's top node)
--   CNFGTR_NODE_DTLS   a node's properties (controls): an index that starts with the node's
--                      index, its kind and default value, and whether it may stay empty
--                      (NULLALLOWED 1) or not (0)
--   CNFGTR_MAP_LOV     the list of values (LOVINDX) that fills a control (CTRLINDX)
--   CNFGTR_LOV_DTLS    the SQL (SQLINDX) of a list of values
--   CNFGTR_SQL_PARAMS  that SQL's parameters by number
--   CNFGTR_SQLPARAMS_PROP_MAP   the property that feeds a parameter (SERIAL = its number) of
--                      the SQL, for the LOV control of node MAPPEDCONTROL (<node index>CTRLS)
--   CNFGTR_LOV_RET_CTRL_MAP     the columns a list of values returns (caption, SERIALNO) and the
--                      control each fills
-- and CNFGTR_GETTOPNODE, the top node (the product) above a node. Read by
-- GeneralServiceBL.GetLOVDetails (002).
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_node_mstr (
    nodeindx varchar(20) PRIMARY KEY,
    nodename varchar(200),
    nodecap  varchar(500)
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_node_map (
    nodeindx   varchar(20) PRIMARY KEY,
    parentindx varchar(20)
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_node_dtls (
    nodeindx    varchar(20),
    propindx    varchar(30),
    prop_id     numeric,          -- the kind of property, with its default value (DataAccessClass)
    defval      varchar(4000),
    nullallowed numeric
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_map_lov (
    ctrlindx varchar(30) PRIMARY KEY,
    lovindx  varchar(30)
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_lov_dtls (
    lovindx varchar(30) PRIMARY KEY,
    sqlindx varchar(30)
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_sql_params (
    sqlindx          varchar(30),
    num_param_number numeric,
    txt_param_name   varchar(100),
    PRIMARY KEY (sqlindx, num_param_number)
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_sqlparams_prop_map (
    sqlindx       varchar(30),
    serial        numeric,
    propindx      varchar(30),
    mappedcontrol varchar(40)
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_lov_ret_ctrl_map (
    lovindx  varchar(30),
    serialno numeric,
    caption  varchar(200),
    ctrlindx varchar(30)
);

-- Follows the parents from p_nodeindx up to the node that has none.
CREATE OR REPLACE FUNCTION confsys.cnfgtr_gettopnode(p_nodeindx varchar) RETURNS varchar
LANGUAGE plpgsql STABLE AS $$
DECLARE
    node   varchar := p_nodeindx;
    parent varchar;
BEGIN
    FOR depth IN 1..100 LOOP
        SELECT parentindx INTO parent FROM confsys.cnfgtr_node_map WHERE nodeindx = node;
        EXIT WHEN parent IS NULL OR parent = node;
        node := parent;
    END LOOP;
    RETURN node;
END $$;
RESET ROLE;

CREATE OR REPLACE FUNCTION public.cnfgtr_gettopnode(p_nodeindx varchar) RETURNS varchar
    LANGUAGE sql STABLE AS $$ SELECT confsys.cnfgtr_gettopnode(p_nodeindx) $$;
ALTER FUNCTION public.cnfgtr_gettopnode(varchar) OWNER TO confsys;
DO $$
DECLARE t text;
BEGIN
    FOREACH t IN ARRAY ARRAY['cnfgtr_node_mstr', 'cnfgtr_node_map', 'cnfgtr_node_dtls', 'cnfgtr_lov_dtls',
                             'cnfgtr_sql_params', 'cnfgtr_sqlparams_prop_map', 'cnfgtr_lov_ret_ctrl_map'] LOOP
        EXECUTE format('CREATE OR REPLACE VIEW public.%I AS SELECT * FROM confsys.%I', t, t);
        EXECUTE format('GRANT ALL ON public.%I TO ins, reins, confsys', t);
    END LOOP;
END $$;
