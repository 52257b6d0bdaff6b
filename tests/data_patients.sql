SET NAMES utf8mb4;
-- Patients area: patients PA*, registrations RA* (2026-07), acupuncture and massage of RA1.
INSERT INTO patient VALUES ('PA1', TO_BASE64(AES_ENCRYPT('張小明', 'tcma')), TO_BASE64(AES_ENCRYPT('CHEUNG SIU MING', 'tcma')), 'M', '1990-01-01', '', '', 1, 1),
  ('PA2', '', TO_BASE64(AES_ENCRYPT('AMY HO', 'tcma')), 'F', '2000-01-01', '', '', 1, 0);
INSERT INTO patient_allergy VALUES ('PA1', '麻黃'), ('PA1', '附子');
INSERT INTO registration VALUES ('RA1', 'CA001', 'PA1', 'S1', 'L1', '2026-07-01 10:00', ''), ('RA2', 'CA002', 'PA2', 'S2', 'L2', '2026-07-02 10:00', '');
INSERT INTO acupoint VALUES ('RA1-A2', 'RA1', ''), ('RA1-A1', 'RA1', '留針');
INSERT INTO acupoint_detail VALUES ('RA1-A2', 2, '手', '內關', 'Arm', 'PC6', '', '右'), ('RA1-A1', 2, '手', '合谷', 'Hand', 'LI4', '', ''),
  ('RA1-A2', 1, '足', '足三里', 'Leg', 'ST36', '灸', ''), ('RA1-A1', 1, '頭', '百會', 'Head', 'GV20', '針', '左');
INSERT INTO acup_method VALUES ('針', 'Needling'), ('灸', 'Moxibustion');
INSERT INTO acup_position VALUES ('左', 'Left');
INSERT INTO massage VALUES ('RA1', '推拿背部');
