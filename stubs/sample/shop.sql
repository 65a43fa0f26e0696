-- Sample rows for a first run against the SQL Server stand-in.
insert into info values ('2026-12-14');
insert into acm values (7, 'Sample Chemist', 'CL', 'C100', 'A');
insert into item values (101);
insert into item values (102);
insert into item values (103);
insert into control values (100);
