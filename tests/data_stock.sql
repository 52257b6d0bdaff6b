SET NAMES utf8mb4;
-- Rows of the stock area.
INSERT INTO herb (herb_id, herb_name_tc, herb_name_en_lt, herb_name_en_py, herb_brand, herb_type, herb_min_qty, herb_cost, herb_status) VALUES
  ('HD1', '甘草', 'Radix Glycyrrhizae', 'Gan Cao', 'BrandD', '單味', 50, 0.2, 1), ('HD2', '黃芪', 'Radix Astragali', 'Huang Qi', 'BrandD', '粉劑', 10, 0.5, 1),
  ('HD3', '停藥', 'Old D', 'Ting Yao', 'BrandD', '單味', 0, 0, 0);
INSERT INTO stock VALUES ('HD1', 'L1', 30), ('HD2', 'L1', 100), ('HD3', 'L1', 0);
INSERT INTO stock_doc (doc_id, doc_type, doc_dt, location_id) VALUES ('PO1', 'PO', '2026-10-02', 'L1'), ('SI1', 'SI', '2026-10-03', 'L1'),
  ('SS1', 'SS', '2026-10-04', 'L1'), ('SA1', 'SA', '2026-10-05', 'L1'), ('ST1', 'ST', '2026-10-01 09:00', 'L1'), ('ST2', 'ST', '2026-10-31 18:00', 'L1'),
  ('ST3', 'ST', '2025-12-31 18:00', 'L2');
INSERT INTO stock_doc_detail VALUES ('PO1', 'HD1', 100, 0.2, ''), ('PO1', 'HD2', 50, 0.5, ''), ('SI1', 'HD1', 50, 0.2, ''), ('SS1', 'HD1', 5, 0, ''),
  ('SA1', 'HD1', -2, 0, ''), ('ST1', 'HD1', 20, 0, ''), ('ST1', 'HD2', 100, 0, ''), ('ST2', 'HD1', 55, 0, ''), ('ST2', 'HD2', 97, 0, '');
INSERT INTO registration VALUES ('RD1', 'CD01', 'P1', 'S1', 'L1', '2026-10-10 10:00', ''), ('RD2', 'CD02', 'P2', 'S2', 'L2', '2026-10-20 10:00', '');
INSERT INTO prescription (pres_id, reg_id, pres_day) VALUES ('RD1-01', 'RD1', 2), ('RD2-01', 'RD2', 3);
INSERT INTO prescription_detail (pres_id, presDtl_order, herb_id, presDtl_qty, presDtl_batch_no) VALUES
  ('RD1-01', 1, 'HD1', 3, 'BD1'), ('RD1-01', 2, 'HD2', 1, 'BD2'), ('RD2-01', 1, 'HD1', 2, 'BD1');
INSERT INTO voucher VALUES ('VD1', 'RD1', 50), ('VD2', 'RD2', 30);
INSERT INTO patient_package VALUES ('PKD1', 'P1', 'L1', '針灸十次', '2026-10-05', 2000, 10, 2), ('PKD2', 'P2', 'L1', '針灸十次', '2026-10-06', 1800, 10, 0),
  ('PKD3', 'P1', 'L2', '推拿五次', '2026-10-07', 900, 5, 1);
