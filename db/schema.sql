-- The clinic's tables that clsReport and DLL_SQL.clsSQL read, in their plainest working form.
-- Patient names are Base64 of AES_ENCRYPT(name, key). Name columns are NOT NULL DEFAULT ''.
SET NAMES utf8mb4;
DROP TABLE IF EXISTS general_setting, report_header, location, staff, cmp_setting, pay_group, patient, patient_allergy,
  registration, acupoint, acupoint_detail, acup_method, acup_position, massage, herb, herb_combo_detail,
  pres_method, prescription, prescription_detail, dispense, payment, stock, stock_doc, stock_doc_detail,
  voucher, patient_package;

CREATE TABLE general_setting (genSet_name VARCHAR(50) PRIMARY KEY, genSet_val VARCHAR(200) NOT NULL DEFAULT '');
INSERT INTO general_setting VALUES ('default_language', 'tc'), ('pres_item_partition', '4'), ('schedule_use', '0'),
  ('pres_age_grpA_frm', '1'), ('pres_age_grpA_to', '12'), ('pres_age_grpB_frm', '13'), ('pres_age_grpB_to', '29'),
  ('pres_age_grpC_frm', '30'), ('pres_age_grpC_to', '64'), ('pres_age_grpD_frm', '65'), ('pres_age_grpD_to', '120'),
  ('rpt_header_show_logo', '1'), ('rpt_header_show_address', '1');
CREATE TABLE report_header (rptHdr_name_tc VARCHAR(100) NOT NULL DEFAULT '', rptHdr_name_en VARCHAR(100) NOT NULL DEFAULT '',
  rptHdr_address VARCHAR(200) NOT NULL DEFAULT '', rptHdr_tel VARCHAR(20) NOT NULL DEFAULT '');

CREATE TABLE location (location_id VARCHAR(10) PRIMARY KEY, location_name VARCHAR(50) NOT NULL DEFAULT '',
  status VARCHAR(10) NOT NULL DEFAULT '啟用');
CREATE TABLE staff (staff_id VARCHAR(10) PRIMARY KEY, staff_name_tc VARCHAR(50) NOT NULL DEFAULT '',
  staff_name_sc VARCHAR(50) NOT NULL DEFAULT '', staff_name_en VARCHAR(50) NOT NULL DEFAULT '',
  staff_cmp_code VARCHAR(20) NOT NULL DEFAULT '', staff_status INT NOT NULL DEFAULT 1,
  staff_basic_salary DECIMAL(10,2) NOT NULL DEFAULT 0, staff_commission_rate DECIMAL(5,2) NOT NULL DEFAULT 0);
-- A practitioner's print settings: the iCMPPrintUnit, iDisplayMethod, iShowComboName and iPrintDetail of fillPresDetails.
CREATE TABLE cmp_setting (staff_id VARCHAR(10) PRIMARY KEY, cmpSet_print_unit INT NOT NULL DEFAULT 0,
  cmpSet_display_method INT NOT NULL DEFAULT 0, cmpSet_show_combo_name INT NOT NULL DEFAULT 1, cmpSet_print_detail INT NOT NULL DEFAULT 1);
CREATE TABLE pay_group (payGrp_id INT PRIMARY KEY, payGrp_item_name VARCHAR(50) NOT NULL DEFAULT '');
CREATE TABLE patient (pat_id VARCHAR(10) PRIMARY KEY, pat_chi_name VARCHAR(200) NOT NULL DEFAULT '',
  pat_eng_name VARCHAR(200) NOT NULL DEFAULT '', pat_sex CHAR(1) NOT NULL DEFAULT '', pat_dob DATE,
  pat_tel VARCHAR(20) NOT NULL DEFAULT '', pat_address VARCHAR(200) NOT NULL DEFAULT '', payGrp_id INT,
  pat_status INT NOT NULL DEFAULT 1);
CREATE TABLE patient_allergy (pat_id VARCHAR(10), patAllergy_herb VARCHAR(50) NOT NULL DEFAULT '');
-- reg_no is the consultation number.
CREATE TABLE registration (reg_id VARCHAR(10) PRIMARY KEY, reg_no VARCHAR(20) NOT NULL DEFAULT '', pat_id VARCHAR(10),
  staff_id VARCHAR(10), location_id VARCHAR(10), reg_date DATETIME, reg_diagnosis VARCHAR(200) NOT NULL DEFAULT '');

-- acup_id is "<reg_id>-A<n>": one group of points of a registration.
CREATE TABLE acupoint (acup_id VARCHAR(20) PRIMARY KEY, reg_id VARCHAR(10), acup_remark VARCHAR(200) NOT NULL DEFAULT '');
CREATE TABLE acupoint_detail (acup_id VARCHAR(20), acupDtl_order INT NOT NULL DEFAULT 0,
  acupDtl_grp VARCHAR(50) NOT NULL DEFAULT '', acupDtl_main VARCHAR(50) NOT NULL DEFAULT '',
  acupDtl_eng_grp VARCHAR(50) NOT NULL DEFAULT '', acupDtl_eng_main VARCHAR(50) NOT NULL DEFAULT '',
  acupDtl_method VARCHAR(50) NOT NULL DEFAULT '', acupDtl_position VARCHAR(50) NOT NULL DEFAULT '');
CREATE TABLE acup_method (acupMethod_chi_name VARCHAR(50) NOT NULL DEFAULT '', acupMethod_eng_name VARCHAR(50) NOT NULL DEFAULT '');
CREATE TABLE acup_position (acupPos_chi_name VARCHAR(50) NOT NULL DEFAULT '', acupPos_eng_name VARCHAR(50) NOT NULL DEFAULT '');
CREATE TABLE massage (reg_id VARCHAR(10), massage_remark VARCHAR(200) NOT NULL DEFAULT '');

-- An item: a herb, or a combo whose herbs are in herb_combo_detail. herb_ratio: plain grams in one
-- concentrated gram.
CREATE TABLE herb (herb_id VARCHAR(10) PRIMARY KEY, herb_name_tc VARCHAR(50) NOT NULL DEFAULT '',
  herb_name_sc VARCHAR(50) NOT NULL DEFAULT '', herb_name_en_lt VARCHAR(80) NOT NULL DEFAULT '',
  herb_name_en_py VARCHAR(80) NOT NULL DEFAULT '', herb_brand VARCHAR(30) NOT NULL DEFAULT '',
  herb_type VARCHAR(30) NOT NULL DEFAULT '', herb_regcode VARCHAR(30) NOT NULL DEFAULT '',
  herb_pres_unit_tc VARCHAR(10) NOT NULL DEFAULT '', herb_pres_unit_sc VARCHAR(10) NOT NULL DEFAULT '',
  herb_pres_unit_en VARCHAR(10) NOT NULL DEFAULT '', herb_ratio DECIMAL(6,2) NOT NULL DEFAULT 1,
  herb_min_qty DECIMAL(10,2) NOT NULL DEFAULT 0, herb_cost DECIMAL(10,2) NOT NULL DEFAULT 0,
  herb_status INT NOT NULL DEFAULT 1);
-- herbComboDtl_herb_amt of the herb (in its own unit) in herbComboDtl_combo_amt of the combo (in the combo's unit).
CREATE TABLE herb_combo_detail (herb_id VARCHAR(10), herbComboDtl_order INT NOT NULL DEFAULT 0, herbComboDtl_herb_id VARCHAR(10),
  herbComboDtl_herb_amt DECIMAL(8,2) NOT NULL DEFAULT 0, herbComboDtl_combo_amt DECIMAL(8,2) NOT NULL DEFAULT 1);
CREATE TABLE pres_method (presMethod_id INT PRIMARY KEY, presMethod_chi_name VARCHAR(30) NOT NULL DEFAULT '',
  presMethod_eng_name VARCHAR(50) NOT NULL DEFAULT '');
-- pres_id ends in two digits. pres_use is '1' for external use: a text column, so that clsReport's
-- "= True" and "= 1" tests both hold for it. clsSQL returns pres_day as text, as fillPresRemark
-- writes the dosage sentence into it.
CREATE TABLE prescription (pres_id VARCHAR(20) PRIMARY KEY, reg_id VARCHAR(10), pres_day INT NOT NULL DEFAULT 1,
  pres_time INT NOT NULL DEFAULT 1, pres_pack DECIMAL(4,1) NOT NULL DEFAULT 1, pres_pack_unit VARCHAR(10) NOT NULL DEFAULT '',
  pres_usage VARCHAR(100) NOT NULL DEFAULT '', pres_show INT NOT NULL DEFAULT 1, pres_use CHAR(1) NOT NULL DEFAULT '0',
  pres_remark VARCHAR(200) NOT NULL DEFAULT '', pres_redispense INT NOT NULL DEFAULT 0,
  pres_redispense_expiry_date DATE, pres_redispense_total_times INT);
-- presDtl_qty is a day's amount in presDtl_unit; the item's names, ratio and code come from herb.
CREATE TABLE prescription_detail (pres_id VARCHAR(20), presDtl_order INT NOT NULL DEFAULT 0, herb_id VARCHAR(10),
  presDtl_combo TINYINT(1) NOT NULL DEFAULT 0, presDtl_unit_tc VARCHAR(10) NOT NULL DEFAULT '',
  presDtl_unit_sc VARCHAR(10) NOT NULL DEFAULT '', presDtl_unit_en VARCHAR(10) NOT NULL DEFAULT '',
  presDtl_qty DECIMAL(8,2) NOT NULL DEFAULT 0, presDtl_remark VARCHAR(100) NOT NULL DEFAULT '', presMethod_id INT,
  presDtl_batch_no VARCHAR(20) NOT NULL DEFAULT '');
CREATE TABLE dispense (disp_id VARCHAR(20), disp_no INT, reg_id VARCHAR(10), pres_id VARCHAR(20), disp_dt DATETIME,
  PRIMARY KEY (disp_id, disp_no));
-- pay_amount is the fees less pay_discount. pay_customize names a customised charge, '' for none.
CREATE TABLE payment (pay_id VARCHAR(20) PRIMARY KEY, reg_id VARCHAR(10), location_id VARCHAR(10), pay_date DATETIME,
  pay_method VARCHAR(20) NOT NULL DEFAULT '', pay_void INT NOT NULL DEFAULT 0,
  pay_consult_fee DECIMAL(10,2) NOT NULL DEFAULT 0, pay_herb_fee DECIMAL(10,2) NOT NULL DEFAULT 0,
  pay_cure_fee DECIMAL(10,2) NOT NULL DEFAULT 0, pay_inspect_fee DECIMAL(10,2) NOT NULL DEFAULT 0,
  pay_discount DECIMAL(10,2) NOT NULL DEFAULT 0, pay_amount DECIMAL(10,2) NOT NULL DEFAULT 0,
  pay_customize VARCHAR(50) NOT NULL DEFAULT '');

CREATE TABLE stock (herb_id VARCHAR(10), location_id VARCHAR(10), stock_qty DECIMAL(10,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (herb_id, location_id));
-- Stock documents by doc_type: PO purchase order, SI stock in, SS stock out, ST stock take, SA adjustment.
CREATE TABLE stock_doc (doc_id VARCHAR(20) PRIMARY KEY, doc_type CHAR(2) NOT NULL, doc_dt DATETIME, location_id VARCHAR(10),
  doc_supplier VARCHAR(50) NOT NULL DEFAULT '', doc_remark VARCHAR(200) NOT NULL DEFAULT '', staff_id VARCHAR(10));
CREATE TABLE stock_doc_detail (doc_id VARCHAR(20), herb_id VARCHAR(10), docDtl_qty DECIMAL(10,2) NOT NULL DEFAULT 0,
  docDtl_price DECIMAL(10,2) NOT NULL DEFAULT 0, docDtl_batch_no VARCHAR(20) NOT NULL DEFAULT '');

CREATE TABLE voucher (voucher_id VARCHAR(20) PRIMARY KEY, reg_id VARCHAR(10), voucher_amt DECIMAL(10,2) NOT NULL DEFAULT 0);
CREATE TABLE patient_package (patpack_id VARCHAR(20) PRIMARY KEY, pat_id VARCHAR(10), location_id VARCHAR(10),
  patpack_pack_name VARCHAR(50) NOT NULL DEFAULT '', patpack_dt DATETIME,
  patpack_amt DECIMAL(10,2) NOT NULL DEFAULT 0, patpack_times INT NOT NULL DEFAULT 0, patpack_used INT NOT NULL DEFAULT 0);
