-- Stand-in for the EMR's database cs2002: only the tables and columns that dranoNor and the
-- common library stand-in read and write, and the login that dranoNor's connection uses.
-- Safe to load again: nothing that is there is dropped.
CREATE DATABASE IF NOT EXISTS cs2002 DEFAULT CHARACTER SET utf8mb4;
USE cs2002;

-- Patients. wj_etc16 keeps the reception service's user id once a reception is matched.
CREATE TABLE IF NOT EXISTS wj (
  wj_auto INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  wj_chart VARCHAR(20) NOT NULL DEFAULT '',
  wj_suname VARCHAR(50) NOT NULL DEFAULT '',
  wj_cSuname VARCHAR(50) NOT NULL DEFAULT '',
  wj_jumin VARCHAR(20) NOT NULL DEFAULT '',
  wj_sex VARCHAR(10) NOT NULL DEFAULT '',
  wj_birthday VARCHAR(8) NOT NULL DEFAULT '',
  wj_hptel VARCHAR(20) NOT NULL DEFAULT '',
  wj_lymd VARCHAR(8) NOT NULL DEFAULT '',
  wj_etc14 VARCHAR(10) NOT NULL DEFAULT '',
  wj_etc16 VARCHAR(50) NOT NULL DEFAULT ''
);

-- Insurance entries of a patient.
CREATE TABLE IF NOT EXISTS bh (
  bh_wjauto INT NOT NULL,
  bh_chart VARCHAR(20) NOT NULL DEFAULT '',
  bh_chymd VARCHAR(8) NOT NULL DEFAULT '',
  bh_yuhyung VARCHAR(10) NOT NULL DEFAULT '',
  bh_jongbl VARCHAR(20),
  bh_piboname VARCHAR(50)
);

-- Receptions of the day.
CREATE TABLE IF NOT EXISTS jd (
  jd_ymd VARCHAR(8) NOT NULL,
  jd_time VARCHAR(6) NOT NULL,
  jd_chart VARCHAR(20) NOT NULL,
  jd_jinchal VARCHAR(20) NOT NULL DEFAULT '',
  jd_saup VARCHAR(10) NOT NULL DEFAULT '',
  jd_check VARCHAR(1) NOT NULL DEFAULT '0',
  jd_suname VARCHAR(50) NOT NULL DEFAULT '',
  jd_jumin VARCHAR(20) NOT NULL DEFAULT '',
  jd_sex VARCHAR(10) NOT NULL DEFAULT '',
  jd_nai VARCHAR(10) NOT NULL DEFAULT '',
  jd_boryu VARCHAR(1) NOT NULL DEFAULT '',
  jd_yuhyung VARCHAR(10) NOT NULL DEFAULT '',
  jd_chymd VARCHAR(8) NOT NULL DEFAULT '',
  jd_sayu VARCHAR(255) NOT NULL DEFAULT '',
  jd_username VARCHAR(50) NOT NULL DEFAULT '',
  jd_er VARCHAR(1) NOT NULL DEFAULT '',
  jd_chojae VARCHAR(1) NOT NULL DEFAULT '',
  jd_gongsang VARCHAR(1) NOT NULL DEFAULT '',
  jd_yewe VARCHAR(1) NOT NULL DEFAULT '',
  jd_qualify VARCHAR(1) NOT NULL DEFAULT '',
  jd_revisit VARCHAR(1) NOT NULL DEFAULT '',
  jd_etc1 VARCHAR(20) NOT NULL DEFAULT '',
  jd_etc2 VARCHAR(20) NOT NULL DEFAULT '',
  jd_etc3 VARCHAR(20) NOT NULL DEFAULT '',
  jd_etc4 VARCHAR(20) NOT NULL DEFAULT '',
  jd_etc14 VARCHAR(20) NOT NULL DEFAULT '',
  jd_etc15 VARCHAR(50) NOT NULL DEFAULT '',
  jd_etc17 VARCHAR(20) NOT NULL DEFAULT '',
  jd_etc18 VARCHAR(50) NOT NULL DEFAULT '',
  jd_ddnonftf VARCHAR(1) NOT NULL DEFAULT '',
  PRIMARY KEY (jd_ymd, jd_chart, jd_time)
);

-- Receptions of patients that have no chart yet, one row a reception.
CREATE TABLE IF NOT EXISTS tempwj (
  tw_jupsuid VARCHAR(50) NOT NULL PRIMARY KEY,
  tw_ddocdocid VARCHAR(50) NOT NULL DEFAULT '',
  tw_name VARCHAR(50) NOT NULL DEFAULT '',
  tw_hp VARCHAR(20) NOT NULL DEFAULT '',
  tw_sex VARCHAR(10) NOT NULL DEFAULT '',
  tw_birth VARCHAR(8) NOT NULL DEFAULT '',
  tw_ymd VARCHAR(8) NOT NULL DEFAULT '',
  tw_time VARCHAR(6) NOT NULL DEFAULT '',
  tw_jinryo VARCHAR(20) NOT NULL DEFAULT '',
  tw_sayu VARCHAR(255) NOT NULL DEFAULT '',
  tw_etc1 VARCHAR(20) NOT NULL DEFAULT '',
  tw_etc2 VARCHAR(20) NOT NULL DEFAULT '',
  tw_etc3 VARCHAR(20) NOT NULL DEFAULT '',
  tw_etc4 VARCHAR(20) NOT NULL DEFAULT '',
  tw_etc5 VARCHAR(20) NOT NULL DEFAULT ''
);

-- Reservations.
CREATE TABLE IF NOT EXISTS yk (
  yk_ykymd VARCHAR(8) NOT NULL,
  yk_chart VARCHAR(20) NOT NULL,
  yk_jinchal VARCHAR(20) NOT NULL DEFAULT '',
  yk_dc VARCHAR(1) NOT NULL DEFAULT '',
  yk_check VARCHAR(1) NOT NULL DEFAULT ''
);

-- Doctors, one row for each period from doctor_ymd; doctor_jungji is the day they stop, or ''.
CREATE TABLE IF NOT EXISTS doctor (
  doctor_code VARCHAR(20) NOT NULL,
  doctor_ymd VARCHAR(8) NOT NULL,
  doctor_myung VARCHAR(50) NOT NULL DEFAULT '',
  doctor_name VARCHAR(50) NOT NULL DEFAULT '',
  doctor_kwamok VARCHAR(10) NOT NULL DEFAULT '',
  doctor_saup VARCHAR(10) NOT NULL DEFAULT '',
  doctor_jungji VARCHAR(8) NOT NULL DEFAULT '',
  doctor_etc3 VARCHAR(10) NOT NULL DEFAULT '',
  PRIMARY KEY (doctor_code, doctor_ymd)
);

-- Codes; the department names are those whose code starts with '16'.
CREATE TABLE IF NOT EXISTS kt (
  kt_code VARCHAR(20) NOT NULL PRIMARY KEY,
  kt_myung VARCHAR(50) NOT NULL DEFAULT ''
);

CREATE USER IF NOT EXISTS 'dranonor'@'127.0.0.1' IDENTIFIED BY 'dranonor';
GRANT ALL PRIVILEGES ON cs2002.* TO 'dranonor'@'127.0.0.1';

-- The clinic keeps Korean time: jupsuRoute turns the service's UTC times into it by adding 9 hours.
SET GLOBAL time_zone = '+09:00';
