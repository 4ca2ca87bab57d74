-- Stands in for the host's database: a few seed rows for one facility.
insert into dt_facility values (1, 'SPRINGFIELD', 'LL');
insert into dt_location values (1, 'MW-01', 'Monitoring well 1', 100.0, 200.0, 512.3, 'ft'), (1, 'MW-02', 'Monitoring well 2', 150.0, 250.0, 509.8, 'ft');
insert into dt_well values (1, 'MW-01', 514.1), (1, 'MW-02', 511.6);
insert into dt_sample values (1, 1, 'MW-01-20260301', 'MW-01 March', '2026-03-01 10:30', 'N', 'MW-01'), (1, 2, 'MW-02-20260301', 'MW-02 March', '2026-03-01 11:15', 'N', 'MW-02');
insert into dt_field_sample values (1, 1, 'SDG-1');
insert into rt_sample_type values ('N', 'NF'), ('FD', 'FQ'), ('LR', 'LQ');
insert into st_config values ('EarthSoft.EDP.Formats', 'EQEDD', 'column', 'analytic_method', 'FIELD-METER');
insert into dt_action_level_parameter values ('GW-SCREEN', 'PH', 'FIELD-METER', 'N', 'WG', 'pH units', 8.5, 6.5), ('GW-SCREEN', 'COND', 'FIELD-METER', 'N', 'WG', 'mS/cm', 2.0, null);
insert into rt_unit_conversion_factor values ('uS/cm', 'mS/cm', 0.001);
insert into dt_planned_sample values (1, 10, 'Q1-2026', 'MW-01-Q1', null, 'MW-01 Q1', 'WG', 'N', 'FIELD', '2026-03-20 09:00', 'MW-01', 'JS', 'ACME'),
  (1, 11, 'Q1-2026', 'MW-02-Q1', null, 'MW-02 Q1', 'WG', 'N', 'FIELD', '2026-03-20 10:00', 'MW-02', 'JS', 'ACME');
insert into dt_planned_test values (1, 10, 1, 'FIELD-PARAMS'), (1, 10, 2, 'VOC'), (1, 11, 1, 'FIELD-PARAMS');
insert into dt_sample_plan_contract_method values (1, 'FIELD-METER', null, 'ACME'), (2, 'SW8260', 'HCL', 'LAB1');
insert into rt_mth_anl_group values ('FIELD-PARAMS', 'Field'), ('VOC', 'Lab');
insert into rt_mth_anl_group_member values ('FIELD-PARAMS', 'PH'), ('FIELD-PARAMS', 'COND'), ('VOC', '71-43-2'), ('VOC', '108-88-3');
insert into rt_analyte values ('PH', 'pH'), ('COND', 'Specific conductance'), ('71-43-2', 'Benzene'), ('108-88-3', 'Toluene');
insert into dt_task values (1, 'Q1-2026', 'First quarter groundwater sampling', '2026-03-15', '2026-03-31');
insert into dt_lithology values (1, 'MW-01', 0, 5, 'Silty sand', 'QAL'), (1, 'MW-01', 5, 20, 'Clay', 'TBF');
insert into dt_test values (1, 100, 1, 'SW8260', '2026-03-03 14:00', 'T', 'INITIAL'), (1, 101, 1, 'FIELD-METER', '2026-03-01 10:30', 'N', 'INITIAL');
