-- Stands in for the host program's database: only the tables, columns and views that the
-- handler's SQL and the host stand-ins read. Tables live in the schema named after the role, which
-- comes first on its search_path.
set client_min_messages = warning;
drop schema if exists obsanor cascade;
create schema obsanor;
set search_path to obsanor;

create table dt_facility (facility_id int primary key, facility_code text, coord_type_code text);
create table dt_location (facility_id int, sys_loc_code text, primary key (facility_id, sys_loc_code));
create view vw_location as select * from dt_location;
create table dt_well (facility_id int, sys_loc_code text, top_casing_elev numeric, primary key (facility_id, sys_loc_code));
create table dt_sample (facility_id int, sample_id int primary key, sys_sample_code text, sample_date timestamp, sys_loc_code text);
create table dt_test (facility_id int, test_id int primary key, sample_id int, analytic_method text, analysis_date timestamp,
    fraction text, test_type text);
create table dt_task (facility_id int, task_code text, task_desc text, primary key (facility_id, task_code));
create table dt_lithology (facility_id int, sys_loc_code text, start_depth numeric, end_depth numeric, material_name text);

create table dt_planned_sample (facility_id int, sample_id int primary key, sys_sample_code text, parent_sample_code text,
    sample_name text, matrix_code text, sample_type_code text, sample_source text, sample_date timestamp, sys_loc_code text,
    sampler text, sampling_company_code text, task_code text);
create table dt_planned_test (facility_id int, sample_id int, contract_method_id int, mth_anl_group_code text);
create table dt_sample_plan_contract_method (contract_method_id int primary key, analytic_method text, preservative text,
    contractor_code text);
create table rt_mth_anl_group (method_analyte_group_code text primary key, group_type text);
create table rt_mth_anl_group_member (method_analyte_group_code text, cas_rn text);
create table rt_analyte (cas_rn text primary key, chemical_name text);

create table rt_company (company_code text primary key, company_type text);
create table rt_sample_type (sample_type_code text primary key, sample_type_class text, needs_parent_sample text);
create table rt_qualifier (qualifier text primary key);
create table rt_file_type (file_type text primary key);
create table rt_analyte_detail (cas_rn text, analyte_type text, remark text, custom_field text, status_flag text);

create table st_config (config_section text, config_key text, object_type text, object_value text, string_value text);
create view user_tables as
    select upper(table_name::text) as table_name from information_schema.tables where table_schema = current_schema();

-- Target tables of the create step's value mappings.
create table dt_result (facility_id int, test_id int, cas_rn text, result_text text, result_numeric numeric);
create table dt_equipment (facility_id int, equipment_code text, equip_size text, remark text);
create table dt_atterberg (facility_id int, sample_id int, liquid_limit text, plastic_limit text);
