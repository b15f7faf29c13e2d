-- Sample data; mo(n, d) is the first day of the month n months from now, plus d days.
create or replace function mo(n int, d int default 0) returns date language sql as $$ select (date_trunc('month', current_date) + make_interval(months => n, days => d))::date $$;
truncate Hospital, Settings, Outlet, Nurstaton, UserHospital, UserRights, MonthlyProcess, StockEntry, MonthlyStock;
insert into Hospital values ('H1', 'City Hospital'), ('H2', 'North Hospital');
insert into Settings values ('Y', 'Y');
insert into Outlet values ('OP1', 'Main Pharmacy', 'H1'), ('OP2', 'North Pharmacy', 'H2');
insert into Nurstaton values ('W1', 'Ward 1', 'H1', 'OP1'), ('W2', 'Ward 2', 'H2', 'OP2');
insert into UserHospital values ('U1', 'H1'), ('U2', 'H2');
insert into UserRights values ('U1', 'PS', 'MONSTCKPROCESS', 'H1', true), ('U2', 'PS', 'MONSTCKPROCESS', 'H2', false);
insert into MonthlyProcess values ('OP1', 'Outlet', 'H1', mo(-4), mo(-2, -1)), ('OP2', 'Outlet', 'H2', mo(-3, 9), null),
  ('W1', 'NS', 'H1', mo(-4), mo(-1, -1)), ('W2', 'NS', 'H2', mo(-3), mo(0, -1));
insert into StockEntry values ('OP1', 'Outlet', 'PARA', mo(-2, 4), 50, true), ('OP1', 'Outlet', 'PARA', mo(-2, 10), -30, true),
  ('OP1', 'Outlet', 'AMOX', mo(-2, 5), 20, true), ('OP1', 'Outlet', 'PARA', mo(-1, 3), -10, true),
  ('W1', 'NS', 'PARA', mo(-1, 6), 5, false), ('OP2', 'Outlet', 'IBU', mo(-3, 12), 40, false), ('OP2', 'Outlet', 'IBU', mo(-2, 3), -5, false);
insert into MonthlyStock values ('OP1', 'Outlet', 'PARA', mo(-3), 80, 40, 20, 100), ('OP1', 'Outlet', 'PARA', mo(-2), 0, 0, 0, 0);
