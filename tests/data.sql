-- The tests' database (facility 1).
insert into dt_facility values (1, 'FAC1', 'LL');
insert into dt_location values (1, 'DBLOC');
insert into dt_sample values (1, 1, 'S1', '2026-01-02 10:00', 'L1');
insert into rt_company values ('ACME', 'CONSULTANT'), ('LABCO', 'LAB');
insert into rt_sample_type values ('N', 'FS', 'N'), ('FD', 'FS', 'Y'), ('LB', 'LQ', 'N');
insert into rt_qualifier values ('J'), ('U');
insert into rt_file_type values ('.pdf');
-- Planned samples: T1 at a well (W1) and at a location without one (P1), T2 elsewhere.
insert into dt_task values (1, 'T1', 'Spring round'), (1, 'T2', 'Other');
insert into dt_location values (1, 'W1'), (1, 'P1');
insert into dt_well values (1, 'W1', 310.5);
insert into dt_lithology values (1, 'W1', 0, 5, 'SAND');
insert into dt_planned_sample values
    (1, 101, 'W1-T1', null, 'W1 spring', 'WG', 'N', 'FIELD', '2026-03-01 09:00', 'W1', 'JS', 'ACME', 'T1'),
    (1, 102, 'P1-T1', null, 'P1 spring', 'SO', 'N', 'FIELD', '2026-03-01 11:00', 'P1', 'JS', 'ACME', 'T1'),
    (1, 103, 'W1-T2', null, 'W1 other', 'WG', 'N', 'FIELD', '2026-04-01 09:00', 'W1', 'JS', 'ACME', 'T2');
insert into dt_sample_plan_contract_method values (1, 'SW8260', 'HCL', 'LABCO'), (2, 'FIELD', null, 'ACME');
insert into rt_mth_anl_group values ('VOC', 'LAB'), ('FLD', 'Field parameters');
insert into rt_mth_anl_group_member values ('VOC', '71-43-2'), ('FLD', 'PH');
insert into rt_analyte values ('71-43-2', 'Benzene'), ('PH', 'pH');
insert into dt_planned_test values (1, 101, 1, 'VOC'), (1, 101, 2, 'FLD'), (1, 102, 1, 'VOC'), (1, 103, 2, 'FLD');
-- Tests of sample S1 for the create step: a lab test, and a field test under each analytic method.
insert into dt_test values (1, 10, 1, 'SW8260', '2026-01-03 08:00', 'T', 'INITIAL'), (1, 11, 1, 'FIELD METER', '2026-01-03 09:00', 'N', 'INITIAL'),
    (1, 12, 1, 'FIELD MEASURE', '2026-01-03 09:00', 'N', 'INITIAL');
