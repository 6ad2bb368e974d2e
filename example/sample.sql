-- Rows for trying the example: one department, two doctors in it, and one patient with an
-- insurance entry whose reception service user id is 'user-1'. Loading it again resets them and
-- that patient's receptions.
USE cs2002;
REPLACE INTO kt (kt_code, kt_myung) VALUES ('1601', '내과');
REPLACE INTO doctor (doctor_code, doctor_ymd, doctor_myung, doctor_name, doctor_kwamok, doctor_saup)
  VALUES ('D01', '20200101', '김내과', 'Kim', '01', '01'), ('D02', '20200101', '이내과', 'Lee', '01', '01');
DELETE FROM wj WHERE wj_chart = '00000001';
DELETE FROM bh WHERE bh_chart = '00000001';
DELETE FROM jd WHERE jd_chart = '00000001';
INSERT INTO wj (wj_chart, wj_suname, wj_cSuname, wj_jumin, wj_sex, wj_birthday, wj_hptel, wj_lymd, wj_etc16)
  VALUES ('00000001', '홍길동', '홍길동', '8501011234567', 'M', '19850101', '01012345678', '20260101', 'user-1');
INSERT INTO bh (bh_wjauto, bh_chart, bh_chymd, bh_yuhyung) SELECT wj_auto, wj_chart, '20260101', '11' FROM wj WHERE wj_chart = '00000001';
