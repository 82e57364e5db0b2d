-- The product's messages that clsConfExHandlingBL (001) finds by id, or by product, data type,
-- form and exception type ("Select * from gen_message_structure"), and GeneralService
-- .GetFormattedProductMessage (002) through it. The columns are read by position first: 0 the
-- heading, 1 the text with its [@%] places, 2 the alert, 3 the severity level.
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.gen_message_structure (
    txt_message_heading    varchar(200),
    txt_message            varchar(4000),
    txt_alert              varchar(50),
    txt_severity_level     varchar(50),
    num_message_id         numeric PRIMARY KEY,
    num_product_code       numeric,
    txt_prod_node_datatype varchar(50),
    txt_form_name          varchar(200),
    txt_ex_type            varchar(200)
);
RESET ROLE;

-- The configurator's parameters (PARAM_CODE, PARAM_VALUE), e.g. MULTIUI_UNDERWRITING that
-- GeneralServiceBL.IsMultiUIEnabled (002) reads encrypted.
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_parameter_table (
    param_code  varchar(100) PRIMARY KEY,
    param_value varchar(4000)
);
RESET ROLE;
