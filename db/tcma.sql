-- Database tcma: the tables that DLL_Patient reads and writes, with a few seed rows. Safe to load again.
CREATE DATABASE IF NOT EXISTS tcma CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
USE tcma;

CREATE TABLE IF NOT EXISTS setting (
  setting_name VARCHAR(50) NOT NULL PRIMARY KEY,
  setting_value VARCHAR(255)
);

-- key counters: the next free value of each key
CREATE TABLE IF NOT EXISTS primary_key (
  pk_name VARCHAR(50) NOT NULL PRIMARY KEY,
  pk_value BIGINT NOT NULL DEFAULT 1
);

CREATE TABLE IF NOT EXISTS pay_group (
  payGrp_id VARCHAR(20) NOT NULL PRIMARY KEY,
  payGrp_name_tc VARCHAR(50), payGrp_name_sc VARCHAR(50), payGrp_name_en VARCHAR(50)
);

CREATE TABLE IF NOT EXISTS relation (
  rel_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  rel_name_tc VARCHAR(50), rel_name_sc VARCHAR(50), rel_name_en VARCHAR(50)
);

CREATE TABLE IF NOT EXISTS referral (
  ref_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ref_name_tc VARCHAR(50), ref_name_sc VARCHAR(50), ref_name_en VARCHAR(50)
);

CREATE TABLE IF NOT EXISTS area (
  area_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  area_name_tc VARCHAR(50), area_name_sc VARCHAR(50), area_name_en VARCHAR(50)
);

CREATE TABLE IF NOT EXISTS estate (
  estate_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  area_id INT, estate_name VARCHAR(100),
  create_by VARCHAR(50), create_dt DATETIME
);

CREATE TABLE IF NOT EXISTS building (
  building_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  estate_id INT, building_name VARCHAR(100),
  create_by VARCHAR(50), create_dt DATETIME
);

-- names and document number: AES-encrypted (Base64 from Visual Basic on the old database, HEX from SQL on the new);
-- the *_upper and pat_hkid_plain columns hold them upper-case, for searching
CREATE TABLE IF NOT EXISTS patient (
  pat_id VARCHAR(20) NOT NULL PRIMARY KEY,
  pat_chi_name VARCHAR(500), pat_chi_name_upper TEXT,
  pat_eng_name VARCHAR(500), pat_eng_name_upper TEXT,
  pat_email VARCHAR(100), pat_sex VARCHAR(10), pat_dob DATE,
  pat_hkid VARCHAR(500), pat_hkid_upper TEXT, pat_hkid_plain TEXT,
  pat_pay_grp VARCHAR(20), pat_tel_1 VARCHAR(30), pat_tel_2 VARCHAR(30),
  pat_addr VARCHAR(500), pat_remark TEXT,
  pat_g6pd TINYINT(1) NOT NULL DEFAULT 0, pat_pg VARCHAR(20), pat_pg_time DATETIME,
  pat_consult_count INT NOT NULL DEFAULT 0, pat_status VARCHAR(20),
  pat_ref VARCHAR(50), pat_ref_other VARCHAR(255), pat_disable TINYINT(1) NOT NULL DEFAULT 0,
  create_by VARCHAR(50), create_dt DATETIME, update_by VARCHAR(50), update_dt DATETIME
);

CREATE TABLE IF NOT EXISTS patient_contact (
  patContact_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  pat_id VARCHAR(20) NOT NULL, patContact_pat_id VARCHAR(20),
  patContact_pat_name_tc VARCHAR(100), patContact_pat_name_sc VARCHAR(100), patContact_pat_name_en VARCHAR(100),
  patContact_pat_tel VARCHAR(30), rel_id INT, location_id VARCHAR(20),
  create_by VARCHAR(50), create_dt DATETIME, update_by VARCHAR(50), update_dt DATETIME,
  KEY (pat_id)
);

CREATE TABLE IF NOT EXISTS patient_allergy (
  patAllergy_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  pat_id VARCHAR(20) NOT NULL, patAllergy_herb VARCHAR(100),
  patAllergy_herb_chi_name VARCHAR(100), patAllergy_herb_sc_name VARCHAR(100), patAllergy_herb_eng_name VARCHAR(100),
  patAllergy_herb_full_pinyin VARCHAR(200), location_id VARCHAR(20),
  create_by VARCHAR(50), create_dt DATETIME, update_by VARCHAR(50), update_dt DATETIME,
  KEY (pat_id)
);

-- registrations, and bookings (reg_booking = 1)
CREATE TABLE IF NOT EXISTS registration (
  reg_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  pat_id VARCHAR(20) NOT NULL, staff_id VARCHAR(50),
  reg_start_time DATETIME, reg_end_time DATETIME, reg_booking TINYINT(1) NOT NULL DEFAULT 0,
  KEY (pat_id)
);

CREATE TABLE IF NOT EXISTS patient_collection (
  pat_id VARCHAR(20) NOT NULL PRIMARY KEY,
  pat_consent INT, location_id VARCHAR(20),
  create_by VARCHAR(50), create_dt DATETIME, update_by VARCHAR(50), update_dt DATETIME
);

INSERT IGNORE INTO primary_key VALUES ('pat_id', 1);
INSERT IGNORE INTO setting VALUES ('data_collection', '1');
INSERT IGNORE INTO pay_group VALUES ('N', '普通', '普通', 'Normal'), ('S', '長者', '长者', 'Senior');
INSERT IGNORE INTO relation VALUES (1, '父親', '父亲', 'Father'), (2, '母親', '母亲', 'Mother'), (3, '配偶', '配偶', 'Spouse'), (4, '子女', '子女', 'Child');
INSERT IGNORE INTO referral VALUES (1, '朋友', '朋友', 'Friend'), (2, '網頁', '网页', 'Website');
INSERT IGNORE INTO area VALUES (1, '香港島', '香港岛', 'Hong Kong Island'), (2, '九龍', '九龙', 'Kowloon'), (3, '新界', '新界', 'New Territories');
INSERT IGNORE INTO estate (estate_id, area_id, estate_name, create_by, create_dt) VALUES (1, 2, 'Mei Foo Sun Chuen', 'admin', NOW());
INSERT IGNORE INTO building (building_id, estate_id, building_name, create_by, create_dt) VALUES (1, 1, 'Block 1', 'admin', NOW());
