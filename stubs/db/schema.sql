-- Stands in for the host's database: exactly the tables and columns that the handler's SQL and
-- its commit calls name, on PostgreSQL.
create table dt_facility (facility_id int primary key, facility_code text, coord_type_code text);
create table dt_location (facility_id int, sys_loc_code text, loc_name text, x_coord numeric, y_coord numeric, surf_elev numeric, elev_unit text);
create view vw_location as select * from dt_location;
create table dt_well (facility_id int, sys_loc_code text, top_casing_elev numeric);
create table dt_sample (facility_id int, sample_id int, sys_sample_code text, sample_name text, sample_date timestamp, sample_type_code text, sys_loc_code text);
create table dt_field_sample (facility_id int, sample_id int, field_sdg text);
create table rt_sample_type (sample_type_code text, sample_type_class text);
create table st_config (config_section text, config_key text, object_type text, object_value text, string_value text);
create table dt_action_level_parameter (action_level_code text, param_code text, analytic_method text, fraction text, matrix text, unit text, warning_level numeric, warning_level_min numeric);
create table rt_unit_conversion_factor (reported_unit text, target_unit text, conversion_factor numeric);
create table dt_planned_sample (facility_id int, sample_id int, task_code text, sys_sample_code text, parent_sample_code text, sample_name text, matrix_code text, sample_type_code text, sample_source text, sample_date timestamp, sys_loc_code text, sampler text, sampling_company_code text);
create table dt_planned_test (facility_id int, sample_id int, contract_method_id int, mth_anl_group_code text);
create table dt_sample_plan_contract_method (contract_method_id int, analytic_method text, preservative text, contractor_code text);
create table rt_mth_anl_group (method_analyte_group_code text, group_type text);
create table rt_mth_anl_group_member (method_analyte_group_code text, cas_rn text);
create table rt_analyte (cas_rn text, chemical_name text);
create table dt_task (facility_id int, task_code text, task_desc text, start_date timestamp, end_date timestamp);
create table dt_lithology (facility_id int, sys_loc_code text, start_depth numeric, end_depth numeric, material_name text, geologic_unit_code text);
create table dt_test (facility_id int, test_id int, sample_id int, analytic_method text, analysis_date timestamp, fraction text, test_type text);
-- rt_analyte_detail and rt_matrix_class take rows by position from the handler.
create table rt_analyte_detail (cas_rn text, analyte_type text, analyte_class text, unit text, status_flag text);
create table rt_matrix_class (matrix_class text, matrix_class_desc text, status_flag text, ebatch int);
-- Target tables whose columns the commit calls set.
create table dt_result (facility_id int, test_id int, cas_rn text, result_text text, result_numeric numeric);
create table dt_atterberg (facility_id int, sample_id int, liquid_limit text);
create table dt_equipment (facility_id int, equipment_code text, equip_size text, remark text);
create table rt_matrix (matrix_code text, matrix_class text, ebatch int);
create table dt_water_level (facility_id int, sys_loc_code text, lnapl_cas_rn text, dnapl_cas_rn text);
