SET NAMES utf8mb4;
-- Income rows: PAYC3 is voided, PAYC4 paid a day after its registration.
INSERT INTO registration VALUES ('RC1', 'C0901', 'P1', 'S1', 'L1', '2026-09-01 10:00', ''), ('RC2', 'C0902', 'P2', 'S2', 'L2', '2026-09-01 11:00', '');
INSERT INTO payment VALUES ('PAYC1', 'RC1', 'L1', '2026-09-01 10:30', '現金', 0, 100, 50, 0, 0, 0, 150, ''),
  ('PAYC2', 'RC2', 'L2', '2026-09-01 11:30', '八達通', 0, 100, 0, 80, 20, 0, 200, '針灸套票'),
  ('PAYC3', 'RC1', 'L1', '2026-09-01 10:40', '現金', 1, 100, 0, 0, 0, 0, 100, ''),
  ('PAYC4', 'RC1', 'L1', '2026-09-02 09:00', '信用卡', 0, 0, 60, 0, 0, 0, 60, '');
