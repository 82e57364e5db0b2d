-- What ClsCoverntQuataReport (002) reads for GeneralService.GetCovernoteDetails and
-- GetQuatationDetails as user ins: the proposal (GEN_PROP_INFORMATION_TAB), its customer, the
-- vehicle risk of product N000706 (N000706_RISK_HEADER, RISK_HEADERS), its cover note numbers
-- (N000706_LOV_VIEW), cover note leaves, the branch offices, the sums insured and premium parts
-- and the cess of the premium. Only the columns those statements read.
SET ROLE ins;
CREATE TABLE IF NOT EXISTS ins.gen_prop_information_tab (
    num_reference_number     numeric,
    dat_reference_date       timestamp,
    num_product_code         numeric,
    txt_product_index        varchar(20),
    num_polciy_no            numeric,
    txt_customer_id          varchar(50),
    txt_customer_name        varchar(200),
    txt_location_description varchar(500),
    txt_covernote_gen_type   varchar(20),
    dat_policy_eff_fromdate  timestamp,
    txt_policy_eff_fromhour  varchar(10),
    dat_policy_eff_todate    timestamp,
    txt_branch_office_code   numeric,        -- compared with GENMST_TAB_OFFICE.NUM_OFFICE_CD
    txt_quotation_number     varchar(50),
    num_net_premium          numeric,
    -- read by the workflow jobs (db/410): proposal status, premium, policy number, policy LOV
    txt_policy_no_char varchar(50), txt_covernote_no varchar(50), txt_active_flag varchar(10), txt_deal_id varchar(50),
    num_transfer_fee numeric, num_total_si numeric, num_endorsement_si numeric, num_basic_premium numeric,
    num_service_tax numeric, num_stamp_duty numeric, num_total_premium numeric, num_terrorism_premium numeric,
    num_endorsement_premium numeric, num_endorsement_service_tax numeric, num_endorsement_stamp_duty numeric,
    num_endorsement_erf_amount numeric, num_endorsement_terrorism_prem numeric, num_erf_amount numeric,
    num_net_od_premium numeric, num_net_tp_premium numeric, num_od_loading_rate numeric, num_tp_loading_rate numeric,
    -- read by DataAccessClass's proposal and policy lookups (db/450)
    num_covernote_no numeric, txt_modeofoperation varchar(50)
);
CREATE TABLE IF NOT EXISTS ins.customer_details (
    customer_id varchar(50) PRIMARY KEY
);
CREATE TABLE IF NOT EXISTS ins.n000706_risk_header (
    reference_num               numeric,
    reference_date              timestamp,
    registrationzone            varchar(50),
    registrationzonedescription varchar(200),
    registrationnumber          varchar(50),
    registrationnumbersection4  varchar(50),
    placeofregistration         varchar(100),
    vehiclemake                 varchar(100),
    vehiclemodel                varchar(100),
    yearofmanufacture           varchar(10),
    carryingcapacity            varchar(20),
    grossvehicleweight          varchar(20),
    enginenumber                varchar(50),
    chassisnumber               varchar(50)
);
CREATE TABLE IF NOT EXISTS ins.risk_headers (
    reference_num  numeric,
    reference_date timestamp,
    information13  varchar(200)
);
CREATE TABLE IF NOT EXISTS ins.n000706_lov_view (
    proposal_no         numeric,
    proposal_date       timestamp,
    auto_covernote_no   varchar(50),
    manual_covernote_no varchar(50)
);
CREATE TABLE IF NOT EXISTS ins.gen_covernote_leaf_details (
    txt_covernote_no varchar(50)
);
CREATE TABLE IF NOT EXISTS ins.genmst_tab_office (
    num_office_cd numeric PRIMARY KEY,
    txt_office    varchar(200)
);
CREATE TABLE IF NOT EXISTS ins.n000706_si_breakup (
    reference_num  numeric,
    reference_date timestamp,
    basevalue      numeric,
    electrical     numeric,
    nonelectrical  numeric,
    trailers       numeric,
    cng            numeric,
    lpg            numeric
);
CREATE TABLE IF NOT EXISTS ins.n000706_premium_breakup (
    reference_num  numeric,
    reference_date timestamp,
    basic_od       numeric,
    basic_tp       numeric,
    paid_driver    numeric,
    pa_owner       numeric
);
CREATE TABLE IF NOT EXISTS ins.premium_calculation_cess (
    reference_number      numeric,
    reference_date        timestamp,
    service_tax           numeric,
    education_cess        numeric,
    higher_education_cess numeric
);
RESET ROLE;
