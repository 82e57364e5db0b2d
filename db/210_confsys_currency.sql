-- Currencies and exchange rates that GeneralServiceBL (002) reads: the currencies, the base one
-- being NUM_CURR_INDEX 0 (GetBaseCurrencySymbol, GetBaseCurrencyDisplaySymbol, the names in the
-- results of the conversions), the current rates (ConvertCurrency, GetExchangeRate,
-- GetCurrencyExRate) and the rates in force before a date (ConvertCurrencyLog, GetExchangeRateLog
-- take the latest row of the _LOG table inserted before it).
SET ROLE confsys;
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_forex_currency_mstr (
    num_curr_index    numeric,
    txt_curr_sym      varchar(10) PRIMARY KEY,
    txt_curr_disp_sym varchar(10),
    txt_curr_name     varchar(100)
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_forex_rate_mstr (
    txt_curr_base_sym     varchar(10),
    txt_curr_sym          varchar(10),
    num_curr_rate         numeric,
    num_curr_rate_inverse numeric,
    PRIMARY KEY (txt_curr_base_sym, txt_curr_sym)
);
CREATE TABLE IF NOT EXISTS confsys.cnfgtr_forex_rate_mstr_log (
    txt_curr_base_sym     varchar(10),
    txt_curr_sym          varchar(10),
    num_curr_rate         numeric,
    num_curr_rate_inverse numeric,
    dat_curr_insert_date  timestamp
);
RESET ROLE;
