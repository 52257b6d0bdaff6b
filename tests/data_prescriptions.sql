SET NAMES utf8mb4;
-- Prescription, dispensing, receipt and case-note rows, all in 2026-08.
INSERT INTO registration VALUES ('RB1', 'C0801', 'P1', 'S1', 'L1', '2026-08-10 10:00', '咳嗽');
INSERT INTO pres_method VALUES (501, '先煎', 'Decoct First');
INSERT INTO prescription VALUES ('RB1-01', 'RB1', 3, 2, 1.5, '包', '飯後服', 1, '0', '', 1, '2026-09-10', 3),
  ('RB1-02', 'RB1', 1, 1, 0.5, '包', '', 1, '1', '', 0, NULL, NULL);
INSERT INTO prescription_detail VALUES ('RB1-01', 1, 'H2', 0, '錢', '钱', 'qian', 2, '', NULL, ''),
  ('RB1-01', 2, 'C1', 1, '克(濃)', '克(浓)', 'g(Conc.)', 10, '', NULL, ''), ('RB1-01', 3, 'H1', 0, '克', '克', 'g', 9, '', 501, 'B01');
INSERT INTO dispense VALUES ('DB1', 1, 'RB1', 'RB1-01', '2026-08-10 10:30'), ('DB1', 2, 'RB1', 'RB1-01', '2026-08-20 10:30'),
  ('DB0', 1, 'RB1', 'RB1-02', '2026-08-10 10:35');
INSERT INTO payment VALUES ('PAYB1', 'RB1', 'L1', '2026-08-10 10:40', '現金', 0, 150, 300, 0, 0, 50, 400, ''),
  ('PAYB2', 'RB1', 'L1', '2026-08-10 10:45', '現金', 1, 150, 0, 0, 0, 0, 150, '');
