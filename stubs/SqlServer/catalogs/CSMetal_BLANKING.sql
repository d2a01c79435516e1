-- The catalog CSMetal_BLANKING of the SQL Server stand-in, at CSMB.
INSERT INTO CSA016 VALUES ('1', 'MST', '2026-12-14', 'Coil B one', 1.5), ('2', 'MST', '2026-12-14', 'Coil B two', 2.25),
  ('1', 'MST', '2026-12-13', 'Sheet B one', 3), ('2', 'MST', '2026-12-13', 'Sheet B two', 4), ('1', 'OTHER', '2026-12-14', 'Coil B other', 5);
INSERT INTO CSR034 VALUES ('1', 'MST', '2026-12-14', 'Steel B one', 1250.75), ('2', 'MST', '2026-12-14', 'Steel B two', 980.5),
  ('1', 'MST', '2026-12-13', 'Zinc B one', 310), ('2', 'MST', '2026-12-13', 'Zinc B two', 42.125);
INSERT INTO CSR038 VALUES ('1', '2026-12-14', 'K-B-101', 12.5), ('2', '2026-12-14', 'K-B-201', 7.75),
  ('1', '2026-12-13', 'K-B-102', 8), ('2', '2026-12-13', 'K-B-202', 9.5);
INSERT INTO CSR08L VALUES ('1', '2026-12-14', 'Broker B one', 15.5), ('2', '2026-12-14', 'Broker B two', 20.25),
  ('1', '2026-12-13', 'Broker B three', 11), ('2', '2026-12-13', 'Broker B four', 0.5);
