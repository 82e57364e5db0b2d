-- The buttons of the fixed pages that a product disables, per mode of operation, sub mode,
-- endorsement and page type: FixedPageDisableButtons.IsButtonDisable (002) counts the rows of
-- CONFSYS.CNFGTR_FIXED_PAGE_BTN_DISABLE that match.
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_fixed_page_btn_disable (
    product_code      varchar(20),
    button_name       varchar(100),
    mode_of_operation varchar(50),
    sub_mode          varchar(50),
    endorsement_code  varchar(50),
    page_type         varchar(50)
);
RESET ROLE;
