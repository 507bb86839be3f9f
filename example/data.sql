-- The example's database: one facility with a location, a sample and the reference values.
insert into dt_facility values (1, 'SITE1', 'LL');
insert into dt_location values (1, 'MW-1'), (1, 'MW-2');
insert into dt_sample values (1, 1, 'MW-1-0101', '2026-01-01 10:00', 'MW-1');
insert into rt_company values ('ACME', 'CONSULTANT'), ('LABCO', 'LAB');
insert into rt_sample_type values ('N', 'FS', 'N'), ('FD', 'FS', 'Y'), ('LB', 'LQ', 'N');
insert into rt_qualifier values ('J'), ('U'), ('B');
insert into rt_file_type values ('.pdf'), ('.txt');
-- Task T1 plans one sample at the well MW-1: benzene for the lab, pH in the field.
insert into dt_task values (1, 'T1', 'Spring round');
insert into dt_well values (1, 'MW-1', 312.4);
insert into dt_planned_sample values (1, 1, 'MW-1-0301', null, 'MW-1 spring', 'WG', 'N', 'FIELD', '2026-03-01 09:00', 'MW-1', 'JS', 'ACME', 'T1');
insert into dt_sample_plan_contract_method values (1, 'SW8260', 'HCL', 'LABCO');
insert into rt_mth_anl_group values ('VOC', 'LAB'), ('PARAM', 'FIELD');
insert into rt_mth_anl_group_member values ('VOC', '71-43-2'), ('PARAM', 'PH');
insert into rt_analyte values ('71-43-2', 'Benzene'), ('PH', 'pH');
insert into dt_planned_test values (1, 1, 1, 'VOC'), (1, 1, null, 'PARAM');
-- The test of the example's result, for the create step.
insert into dt_test values (1, 1, 1, 'SW8260', '2025-12-31 09:00', 'T', 'INITIAL');
