-- The example's database: one facility with a location, a sample and the reference values.
insert into dt_facility values (1, 'SITE1', 'LL');
insert into dt_location values (1, 'MW-1'), (1, 'MW-2');
insert into dt_sample values (1, 1, 'MW-1-0101', '2026-01-01 10:00', 'MW-1');
insert into rt_company values ('ACME', 'CONSULTANT'), ('LABCO', 'LAB');
insert into rt_sample_type values ('N', 'FS', 'N'), ('FD', 'FS', 'Y'), ('LB', 'LQ', 'N');
insert into rt_qualifier values ('J'), ('U'), ('B');
insert into rt_file_type values ('.pdf'), ('.txt');
