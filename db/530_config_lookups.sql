-- Configuration lookups of dbutil (001_DbUtility, dbUtilityClass.vb and dbutil.10): the product's
-- general parameters (cfGetProductGeneralParams), the configurator's node tree (node names in
-- confsys.cnfgtr_node_mstr, parent links in confsys.cnfgtr_node_map, both in db/230;
-- cfGetNodeIndexFromNodeName) and CONFSYS.CNFGTR_GETFULLPATH (GetFullPath: the
-- node names from the root down to the node, joined by '/').
SET ROLE ins;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_product_general_params (
    txt_product_code varchar(10),
    txt_param_key    varchar(100),
    txt_param_value  varchar(4000),
    num_applicable   numeric
);

RESET ROLE;
SET ROLE confsys;

CREATE OR REPLACE FUNCTION confsys.cnfgtr_getfullpath(nindex varchar, OUT path varchar)
LANGUAGE sql AS $$
    WITH RECURSIVE up(nodeindx, parentindx, depth) AS (
        SELECT nodeindx, parentindx, 0 FROM confsys.cnfgtr_node_map WHERE nodeindx = nindex
        UNION ALL
        SELECT m.nodeindx, m.parentindx, up.depth + 1
        FROM confsys.cnfgtr_node_map m JOIN up ON m.nodeindx = up.parentindx
        WHERE up.depth < 100)
    SELECT string_agg(n.nodename, '/' ORDER BY up.depth DESC)::varchar
    FROM up JOIN confsys.cnfgtr_node_mstr n ON n.nodeindx = up.nodeindx $$;

RESET ROLE;
