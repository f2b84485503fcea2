-- Sample rows for the SQL Server stand-in (stubs/start.sh): branch 7, two company groups, three items.
insert into control values ('7');
insert into ModuleName values ('TRADENAME', 'Demo Store');
insert into CompanyGroup values (1, 'Alpha Group', '', ''), (2, '~Old Group', '', '');
insert into company values (10, 'Alpha Pharma', 1), (11, 'Beta Labs', 2);
insert into Salt values (1, 'Paracetamol'), (2, 'Caffeine');
insert into item (code, name, pic, mrp, clqty, compcode, Saltcode, saltcode1, status, flag, vdt)
values (1, 'Tab A', '10s', 12.5, 7, 10, 1, 2, '', '', '2024-01-02 10:00:00'),
       (2, 'Syrup B', '100ml', 30, 3, 11, 2, null, '', '', '2024-01-03 11:30:00'),
       (3, 'Cap C', '10s', 45, 0, 10, null, null, '*', '', '2024-01-04 09:15:00');
