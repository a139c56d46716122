-- MariaDB schema of the clinic tables that clsPatRcd reads (database tcma).
-- Patient names are stored as TO_BASE64(AES_ENCRYPT(name, key)).
CREATE TABLE general_setting (genSet_name VARCHAR(50) PRIMARY KEY, genSet_val VARCHAR(50));
CREATE TABLE patient (pat_id VARCHAR(20) PRIMARY KEY, pat_chi_name TEXT, pat_eng_name TEXT, pat_sex CHAR(1));
CREATE TABLE patient_contact (pat_id VARCHAR(20), patContact_pat_id VARCHAR(20), patContact_pat_name_tc VARCHAR(50),
  patContact_pat_name_sc VARCHAR(50), patContact_pat_name_en VARCHAR(50), rel_name VARCHAR(20));
CREATE TABLE registration (reg_id VARCHAR(20) PRIMARY KEY, pat_id VARCHAR(20), reg_dt DATETIME, regStatus_id INT);
CREATE TABLE consultation (reg_id VARCHAR(20) PRIMARY KEY, con_complaint TEXT, con_diagnosis TEXT);
-- pres_id is the reg_id plus "-P" and two digits, acup_id the reg_id plus "-A" and two digits.
CREATE TABLE prescription (pres_id VARCHAR(24), reg_id VARCHAR(20), herb_name VARCHAR(50), pres_gram DECIMAL(6,1));
CREATE TABLE acupoint (acup_id VARCHAR(24), reg_id VARCHAR(20), acup_name VARCHAR(50));
CREATE TABLE massage (reg_id VARCHAR(20), massage_part VARCHAR(50), massage_min INT);
CREATE TABLE image_detail (reg_id VARCHAR(20), imgDtl_path VARCHAR(255));
CREATE TABLE payment (reg_id VARCHAR(20), pay_item VARCHAR(50), pay_amount DECIMAL(10,2));
CREATE TABLE dispense (pres_id VARCHAR(24), dispense_no INT, herb_name VARCHAR(50), dispense_gram DECIMAL(6,1));
CREATE TABLE report_type (rptType_id INT PRIMARY KEY, rptType_name_tc VARCHAR(50), rptType_name_sc VARCHAR(50), rptType_name_en VARCHAR(50));
CREATE TABLE print_report (rptType_id INT, reg_id VARCHAR(20), printRpt_count INT, printRpt_staff_tc VARCHAR(50),
  printRpt_staff_sc VARCHAR(50), printRpt_staff_en VARCHAR(50), printRpt_dt DATETIME);

INSERT INTO report_type VALUES (1, '收據', '收据', 'Receipt'), (2, '病假證明書', '病假证明书', 'Sick leave certificate'),
  (3, '到診證明書', '到诊证明书', 'Attendance certificate');
