-- The catalog CSMetal_EVDANO of the SQL Server stand-in, at CSMW. The FTP account is that of README.md.
INSERT INTO CS_FTP VALUES ('www.vendor.example', 'bQZzsTA0eDNF73wRcC+xnQ==', 'DpKV2pzOH0O1yd3q5FSSuA==', '127.0.0.1');
INSERT INTO CSA016 VALUES ('1', 'MST', '2026-12-14', 'Coil W one', 1.5), ('2', 'MST', '2026-12-14', 'Coil W two', 2.25),
  ('1', 'MST', '2026-12-13', 'Sheet W one', 3), ('2', 'MST', '2026-12-13', 'Sheet W two', 4), ('1', 'OTHER', '2026-12-14', 'Coil W other', 5);
INSERT INTO CSR034 VALUES ('1', 'MST', '2026-12-14', 'Steel W one', 1250.75), ('2', 'MST', '2026-12-14', 'Steel W two', 980.5),
  ('1', 'MST', '2026-12-13', 'Zinc W one', 310), ('2', 'MST', '2026-12-13', 'Zinc W two', 42.125);
INSERT INTO CSR038 VALUES ('1', '2026-12-14', 'K-W-101', 12.5), ('2', '2026-12-14', 'K-W-201', 7.75),
  ('1', '2026-12-13', 'K-W-102', 8), ('2', '2026-12-13', 'K-W-202', 9.5);
INSERT INTO CSR08L VALUES ('1', '2026-12-14', 'Broker "W" one', 15.5), ('2', '2026-12-14', 'Broker W two', 20.25),
  ('1', '2026-12-13', 'Broker W three', 11), ('2', '2026-12-13', 'Broker W four', 0.5);
