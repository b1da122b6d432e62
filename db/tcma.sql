-- The acupoint tables of the clinic database tcma and the user that the connection string
-- named tcma logs in as. No seed rows: each clinic enters its own.
CREATE DATABASE IF NOT EXISTS tcma CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'tcma'@'localhost' IDENTIFIED BY 'tcma';
GRANT SELECT, INSERT, UPDATE, DELETE ON tcma.* TO 'tcma'@'localhost';
USE tcma;

-- The method and position names fill the grid's dropdowns, so none is NULL.
CREATE TABLE IF NOT EXISTS acupoint_method (
  acupMethod_id INT AUTO_INCREMENT PRIMARY KEY,
  acupMethod_name_tc VARCHAR(50) NOT NULL DEFAULT '', acupMethod_name_sc VARCHAR(50) NOT NULL DEFAULT '',
  acupMethod_name_en VARCHAR(50) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS acupoint_position (
  acupPos_id INT AUTO_INCREMENT PRIMARY KEY,
  acupPos_name_tc VARCHAR(50) NOT NULL DEFAULT '', acupPos_name_sc VARCHAR(50) NOT NULL DEFAULT '',
  acupPos_name_en VARCHAR(50) NOT NULL DEFAULT ''
);

-- The meridian groups and their acupoints.
CREATE TABLE IF NOT EXISTS acupoint_group (
  acupGrp_id VARCHAR(10) PRIMARY KEY,
  acupGrp_name_tc VARCHAR(50), acupGrp_name_sc VARCHAR(50), acupGrp_name_en VARCHAR(50)
);

CREATE TABLE IF NOT EXISTS acupoint_main (
  acupMain_id VARCHAR(10) PRIMARY KEY,
  acupGrp_id VARCHAR(10) NOT NULL,
  acupMain_name_tc VARCHAR(50), acupMain_name_sc VARCHAR(50), acupMain_name_en VARCHAR(50),
  acupMain_pinyin VARCHAR(50),
  acupMain_stk_no INT
);

-- A consultation's acupoint headers and their details.
CREATE TABLE IF NOT EXISTS consult_acupoint (
  consult_no VARCHAR(20) NOT NULL,
  acup_id VARCHAR(20) NOT NULL,
  pat_no VARCHAR(20), reg_no VARCHAR(20), staff_name VARCHAR(50), cmp_code VARCHAR(20),
  create_by VARCHAR(50), create_dt DATETIME,
  PRIMARY KEY (consult_no, acup_id)
);

CREATE TABLE IF NOT EXISTS consult_acupoint_dtl (
  consult_no VARCHAR(20) NOT NULL,
  acup_id VARCHAR(20) NOT NULL,
  acupDtl_id VARCHAR(20) NOT NULL,
  pat_no VARCHAR(20), reg_no VARCHAR(20), staff_name VARCHAR(50), cmp_code VARCHAR(20),
  acupDtl_grp_id VARCHAR(10), acupDtl_grp_tc VARCHAR(50), acupDtl_grp_sc VARCHAR(50), acupDtl_grp_en VARCHAR(50),
  acupDtl_main_id VARCHAR(10), acupDtl_main_tc VARCHAR(50), acupDtl_main_sc VARCHAR(50), acupDtl_main_en VARCHAR(50),
  acupDtl_order INT,
  acupDtl_method_tc VARCHAR(50), acupDtl_method_sc VARCHAR(50), acupDtl_method_en VARCHAR(50),
  acupDtl_position VARCHAR(50),
  create_by VARCHAR(50), create_dt DATETIME,
  PRIMARY KEY (consult_no, acup_id, acupDtl_id)
);

-- The acupoint chart pictures, and where each acupoint stands on a picture.
CREATE TABLE IF NOT EXISTS acupoint_flash (
  acupFlash_id INT AUTO_INCREMENT PRIMARY KEY,
  acupFlash_name VARCHAR(50),
  acupFlash_image LONGBLOB
);

CREATE TABLE IF NOT EXISTS acupoint_flash_dtl (
  acupFlashDtl_id INT AUTO_INCREMENT PRIMARY KEY,
  acupFlash_id INT NOT NULL,
  acupMain_id VARCHAR(10),
  acupFlashDtl_x INT, acupFlashDtl_y INT
);
