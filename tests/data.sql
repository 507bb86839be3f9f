-- The tests' database (facility 1).
insert into dt_facility values (1, 'FAC1', 'LL');
insert into dt_location values (1, 'DBLOC');
insert into dt_sample values (1, 1, 'S1', '2026-01-02 10:00', 'L1');
insert into rt_company values ('ACME', 'CONSULTANT'), ('LABCO', 'LAB');
insert into rt_sample_type values ('N', 'FS', 'N'), ('FD', 'FS', 'Y'), ('LB', 'LQ', 'N');
insert into rt_qualifier values ('J'), ('U');
insert into rt_file_type values ('.pdf');
