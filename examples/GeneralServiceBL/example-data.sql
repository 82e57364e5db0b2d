-- Sample rows for the GeneralServiceBL example (load as user ins; safe to load again): the base
-- currency INR with its rate to USD, the rounding unit F00006, and product E140000 whose node
-- Vehicle > Make is filled by the list of values EXMAKE.
DELETE FROM confsys.cnfgtr_forex_currency_mstr WHERE txt_curr_sym IN ('INR', 'USD') OR num_curr_index = 0;
INSERT INTO confsys.cnfgtr_forex_currency_mstr VALUES (0, 'INR', 'Rs.', 'Indian Rupee'), (1, 'USD', '$', 'US Dollar');
DELETE FROM confsys.cnfgtr_forex_rate_mstr WHERE txt_curr_base_sym = 'INR' AND txt_curr_sym = 'USD';
INSERT INTO confsys.cnfgtr_forex_rate_mstr VALUES ('INR', 'USD', 0.012, 83.4567);
DELETE FROM ins.cnfgtr_udtype_mstr WHERE txt_udtype_code = 'F00006';
INSERT INTO ins.cnfgtr_udtype_mstr VALUES ('F00006', 2, DATE '2000-01-01', NULL);

DELETE FROM confsys.cnfgtr_node_mstr WHERE nodeindx LIKE 'E14%';
INSERT INTO confsys.cnfgtr_node_mstr VALUES ('E140000', 'PrivateCar', 'Private Car'), ('E140001', 'Vehicle', 'Vehicle'),
    ('E140002', 'Make', 'Make');
DELETE FROM confsys.cnfgtr_node_map WHERE nodeindx LIKE 'E14%';
INSERT INTO confsys.cnfgtr_node_map VALUES ('E140000', NULL), ('E140001', 'E140000'), ('E140002', 'E140001');
DELETE FROM confsys.cnfgtr_node_dtls WHERE nodeindx LIKE 'E14%';
INSERT INTO confsys.cnfgtr_node_dtls (nodeindx, propindx, nullallowed) VALUES ('E140002', 'E140002P01', 0);
DELETE FROM confsys.cnfgtr_map_lov WHERE ctrlindx LIKE 'E14%';
INSERT INTO confsys.cnfgtr_map_lov VALUES ('E140002P01', 'EXMAKE');
DELETE FROM confsys.cnfgtr_lov_dtls WHERE lovindx = 'EXMAKE';
INSERT INTO confsys.cnfgtr_lov_dtls VALUES ('EXMAKE', 'EXMAKESQL');
DELETE FROM confsys.cnfgtr_sql_params WHERE sqlindx = 'EXMAKESQL';
INSERT INTO confsys.cnfgtr_sql_params VALUES ('EXMAKESQL', 1, 'pSearch');
DELETE FROM confsys.cnfgtr_lov_ret_ctrl_map WHERE lovindx = 'EXMAKE';
INSERT INTO confsys.cnfgtr_lov_ret_ctrl_map VALUES ('EXMAKE', 1, 'Make', 'E140002P01');
