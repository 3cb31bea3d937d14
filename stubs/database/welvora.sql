-- Replacement of the host database: only the tables and columns the handler's SQL names.
create table dt_facility (facility_id integer primary key, facility_code text, facility_name text, program_code text);
create table dt_location (facility_id integer, sys_loc_code text);
create table dt_subfacility (facility_id integer, subfacility_code text, sys_loc_code text);
create table dt_task (facility_id integer, task_code text, task_desc text);
create table dt_sample (sample_id integer, facility_id integer, sys_sample_code text, sample_date timestamp);
create table rt_company (company_code text, company_type text);
create table st_group_type (group_type text);
create sequence sample_id_seq start 1000;
create table all_constraints (owner text, constraint_name text, search_condition text);
create table all_cons_columns (owner text, constraint_name text, table_name text, column_name text);
