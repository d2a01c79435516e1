-- The catalog CSMetal_BOI of the SQL Server stand-in, at CSMI.
INSERT INTO CSA016 VALUES ('1', 'MST', '2026-12-14', 'Coil I one', 1.5), ('2', 'MST', '2026-12-14', 'Coil I two', 2.25),
  ('1', 'MST', '2026-12-13', 'Sheet I one', 3), ('2', 'MST', '2026-12-13', 'Sheet I two', 4), ('1', 'OTHER', '2026-12-14', 'Coil I other', 5);
INSERT INTO CSR034 VALUES ('1', 'MST', '2026-12-14', 'Steel I one', 1250.75), ('2', 'MST', '2026-12-14', 'Steel I two', 980.5),
  ('1', 'MST', '2026-12-13', 'Zinc I one', 310), ('2', 'MST', '2026-12-13', 'Zinc I two', 42.125);
INSERT INTO CSR038 VALUES ('1', '2026-12-14', 'K-I-101', 12.5), ('2', '2026-12-14', 'K-I-201', 7.75),
  ('1', '2026-12-13', 'K-I-102', 8), ('2', '2026-12-13', 'K-I-202', 9.5);
INSERT INTO CSR08L VALUES ('1', '2026-12-14', 'Broker I one', 15.5), ('2', '2026-12-14', 'Broker I two', 20.25),
  ('1', '2026-12-13', 'Broker I three', 11), ('2', '2026-12-13', 'Broker I four', 0.5);
