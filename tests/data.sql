-- Rows that the tests read, loaded after db/schema.sql. Names are encrypted with the key 'tcma'.
SET NAMES utf8mb4;
INSERT INTO location VALUES ('L1', '總店', '啟用'), ('L2', '分店', '停用');
INSERT INTO staff VALUES ('S1', '陳醫師', '陈医师', 'Dr Chan', 'CMP001', 1, 20000, 10), ('S2', '李醫師', '李医师', 'Dr Lee', 'CMP002', 0, 18000, 5);
INSERT INTO cmp_setting VALUES ('S1', 2, 1, 1, 1);
INSERT INTO report_header VALUES ('中醫診所', 'Chinese Medicine Clinic', '香港', '21234567');
INSERT INTO pay_group VALUES (1, '普通'), (2, '長者');
INSERT INTO patient VALUES ('P1', TO_BASE64(AES_ENCRYPT('陳大文', 'tcma')), TO_BASE64(AES_ENCRYPT('CHAN TAI MAN', 'tcma')), 'M', '1960-06-15', '91234567', '九龍', 2, 1),
  ('P2', '', TO_BASE64(AES_ENCRYPT('MARY LEE', 'tcma')), 'F', '2018-03-01', '', '', 1, 0);
INSERT INTO patient_allergy VALUES ('P1', '麻黃'), ('P1', '附子');
INSERT INTO registration VALUES ('R1', 'C0001', 'P1', 'S1', 'L1', '2026-12-01 10:00', '感冒'),
  ('R2', 'C0002', 'P2', 'S2', 'L2', '2026-12-01 15:00', '咳嗽'), ('R3', 'C0003', 'P1', 'S1', 'L1', '2026-11-15 11:00', '失眠');
INSERT INTO herb VALUES ('H1', '熟地黃', '熟地黄', 'Radix Rehmanniae Praeparata', 'Shu Di Huang', 'BrandA', '單味', 'HK-1', '克', '克', 'g', 5, 100, 0.5, 1),
  ('H2', '當歸', '当归', 'Radix Angelicae Sinensis', 'Dang Gui', 'BrandA', '單味', '', '克', '克', 'g', 4, 50, 0.8, 1),
  ('C1', '六味地黃丸', '六味地黄丸', 'Liu Wei Di Huang Wan', 'Liu Wei Di Huang Wan', 'BrandB', '複方', 'HK-9', '克(濃)', '克(浓)', 'g(Conc.)', 5, 10, 2, 1),
  ('H3', '舊藥', '旧药', 'Old Herb', 'Jiu Yao', 'BrandB', '單味', '', '克', '克', 'g', 1, 0, 0.1, 0);
INSERT INTO herb_combo_detail VALUES ('C1', 1, 'H1', 3, 25), ('C1', 2, 'H2', 2, 25);
INSERT INTO stock VALUES ('H1', 'L1', 80), ('H2', 'L1', 500), ('C1', 'L1', 40), ('H1', 'L2', 5);
INSERT INTO payment VALUES ('PAY1', 'R1', 'L1', '2026-12-01 10:30', '現金', 0, 150, 200, 0, 0, 20, 330, ''),
  ('PAY2', 'R2', 'L2', '2026-12-01 15:30', '八達通', 0, 150, 0, 100, 50, 0, 300, '針灸套票'),
  ('PAY3', 'R1', 'L1', '2026-12-01 11:00', '現金', 1, 150, 0, 0, 0, 0, 150, ''),
  ('PAY4', 'R3', 'L1', '2026-11-15 11:30', '信用卡', 0, 150, 120, 0, 0, 0, 270, '');
-- The first and the last payment date of all the data: other rows keep to 2026.
INSERT INTO registration VALUES ('R0', 'C0000', 'P2', 'S2', 'L2', '2025-12-31 09:00', ''), ('R9', 'C0009', 'P2', 'S2', 'L2', '2027-01-02 09:00', '');
INSERT INTO payment VALUES ('PAY0', 'R0', 'L2', '2025-12-31 09:30', '現金', 0, 100, 0, 0, 0, 0, 100, ''),
  ('PAY9', 'R9', 'L2', '2027-01-02 09:30', '現金', 1, 100, 0, 0, 0, 0, 100, '');
INSERT INTO patient_package VALUES ('PK1', 'P1', 'L1', '針灸十次', '2026-12-01 10:40', 2000, 10, 1), ('PK2', 'P2', 'L2', '推拿五次', '2026-11-15 12:00', 900, 5, 5);
