-- =====================================================================================
-- sample.sql : 請求書発行（DL18）を手で動かすための見本データ（会社 001、締日 2024/11/30）
-- 何度読み込んでもよい（自分の行を消してから入れ直す。発行済も未発行に戻る）。
--   請求先 T0001 見本建設（得意先 T0001 と T0011、T0011 の現場 G01）WebReport ユーザー wruser01
--     前回残 20,000（10/31 締）、入金 20,000（11/15）
--     売上 1001（T0001）10%：10,000 + 5,000、消費税 1,500
--     売上 1002（T0011 現場 G01）8%：3,000、消費税 240
--     → 税抜 18,000、消費税 1,740、今回売上 19,740、繰越 0、今回請求 19,740
--   請求先 T0002 見本商店
--     売上 1003 10%：8,000、消費税 800 → 今回売上 8,800、今回請求 8,800
-- =====================================================================================

-- この会社は WebReport 連携を契約している例（ｱｯﾌﾟﾛｰﾄﾞ F7 と「WebReport連携得意先のみ」が出る）
UPDATE C11_UNYO SET UNYO_VALUE = '1' WHERE KAISYA_CD = '001' AND UNYO_CD = 'WEB_REPORT_OPTION';
DELETE FROM R12_SEIQ WHERE KAISYA_CD = '001' AND SEQSK_CD IN ('T0001', 'T0002');
DELETE FROM D12_URI_BD WHERE KAISYA_CD = '001' AND DATA_NO IN (1001, 1002, 1003);
DELETE FROM D11_URI_HD WHERE KAISYA_CD = '001' AND DATA_NO IN (1001, 1002, 1003);
DELETE FROM D72_NYUKN_BD WHERE KAISYA_CD = '001' AND DATA_NO = 2001;
DELETE FROM D71_NYUKN_HD WHERE KAISYA_CD = '001' AND DATA_NO = 2001;
DELETE FROM M63_SEQSK_ZAN WHERE KAISYA_CD = '001' AND SEQSK_CD IN ('T0001', 'T0002');
DELETE FROM LU10_SEIQ WHERE KAISYA_CD = '001' AND SEQSK_CD IN ('T0001', 'T0002');
DELETE FROM M33_GENBA WHERE KAISYA_CD = '001' AND TOKSK_CD = 'T0011';
DELETE FROM M32_TOKSK WHERE KAISYA_CD = '001' AND TOKSK_CD IN ('T0001', 'T0011', 'T0002');

-- 伝票区分：売上と入金
INSERT INTO C06_DENKU (KAISYA_CD, DENKU_CD, DENKU_RM, GENKAKE_FL, URIK_FUGO) VALUES
    ('001', '501', '売上', 1, 1),
    ('001', '610', '振込入金', 1, -1)
ON CONFLICT DO NOTHING;

-- 得意先（請求先は SEQSK_CD = TOKSK_CD）。月末締（99）、11/30 の締切済（SEIQ_SIM_YMD・SIME_TIME）
INSERT INTO M32_TOKSK (KAISYA_CD, TOKSK_CD, SEQSK_CD, TOKSK_NM1, TOKSK_NM2, TOKSK_RM, TOKSK_KM, KEISYO_NM, POST_NO, ADR1,
                       JIGYOU_CD, EIG_TNT_CD, GENKAKE_FL, SIME_TYPE, SIME_YMD1, SEIQ_FL, SEK_PRN_FL, SIYO_KBN, TAX_PROC_FL,
                       SEIQ_SIM_YMD, SIME_TIME, NYUKIN_GRP_KBN, WR_USER_NAME) VALUES
    ('001', 'T0001', 'T0001', '見本建設株式会社', '', '見本建設', 'ミホンケンセツ', '御中', '100-0002', '東京都千代田区見本1-1',
     '001', '0001', 1, 0, 99, 0, 1, 1, 1, '20241199', '2024-12-01 09:00:00', '', 'wruser01'),
    ('001', 'T0011', 'T0001', '見本建設株式会社', '東京支店', '見本建設東京', 'ミホンケンセツトウキョウ', '御中', '', '',
     '001', '0001', 1, 0, 99, 0, 1, 1, 1, '20241199', '2024-12-01 09:00:00', '', ''),
    ('001', 'T0002', 'T0002', '見本商店', '', '見本商店', 'ミホンショウテン', '様', '100-0003', '東京都千代田区見本2-2',
     '001', '0001', 1, 0, 99, 0, 1, 1, 1, '20241199', '2024-12-01 09:00:00', '', '');
INSERT INTO M33_GENBA (KAISYA_CD, TOKSK_CD, GENBA_CD, GENBA_NM1, GENBA_NM2)
    VALUES ('001', 'T0011', 'G01', '見本ビル新築工事', '');

-- 請求締処理（LU10）の結果：前回締の残高と、今回締めた請求先
INSERT INTO M63_SEQSK_ZAN (KAISYA_CD, SEQSK_CD, ST_SEZN_YMD, ST_SEZN_KIN) VALUES ('001', 'T0001', '20241099', 20000);
INSERT INTO LU10_SEIQ (KAISYA_CD, SEQSK_CD) VALUES ('001', 'T0001'), ('001', 'T0002');

-- 売上伝票（11 月締）
INSERT INTO D11_URI_HD (KAISYA_CD, DATA_NO, DEN_NO, SEQSK_CD, TOKSK_CD, TOKSK_NM1, GENBA_CD, GENBA_NM1, JIGYOU_CD, TAN_CD,
                        DEN_YMD, SIME_YMD, KEIJO_FL, GENKAKE_FL, TAX_PROC_FL, TOTAL_KIN) VALUES
    ('001', 1001, 1001, 'T0001', 'T0001', '見本建設株式会社', '',    '',                 '001', '0001', '20241105', '20241199', 1, 1, 1, 16500),
    ('001', 1002, 1002, 'T0001', 'T0011', '見本建設株式会社', 'G01', '見本ビル新築工事', '001', '0001', '20241120', '20241199', 1, 1, 1, 3240),
    ('001', 1003, 1003, 'T0002', 'T0002', '見本商店',         '',    '',                 '001', '0001', '20241110', '20241199', 1, 1, 1, 8800);
INSERT INTO D12_URI_BD (KAISYA_CD, DATA_NO, MEI_SEQ, LINE_NO, DENKU_CD, HIN_CD, HIN_NM1, SUR, TANI_NM, TANKA, KIN, ZEIOFF,
                        KAZEI_CD, ZEIRIT, IKKATUZEI) VALUES
    ('001', 1001, 1, 1, '501', 'A001', '足場材', 10, '本', 1000, 10000, 10000, '01', 10, 1000),
    ('001', 1001, 2, 2, '501', 'A002', '運搬費',  1, '式', 5000,  5000,  5000, '01', 10,  500),
    ('001', 1002, 1, 1, '501', 'B001', '飲料',   30, '本',  100,  3000,  3000, '02',  8,  240),
    ('001', 1003, 1, 1, '501', 'A001', '足場材',  8, '本', 1000,  8000,  8000, '01', 10,  800);

-- 入金伝票（11/15 振込 20,000）
INSERT INTO D71_NYUKN_HD (KAISYA_CD, DATA_NO, DEN_NO, DEN_YMD, SEQSK_CD, TOKSK_CD, SIME_TYPE, SIME_YMD, TAN_CD)
    VALUES ('001', 2001, 2001, '20241115', 'T0001', 'T0001', 0, '20241199', '0001');
INSERT INTO D72_NYUKN_BD (KAISYA_CD, DATA_NO, LINE_NO, DENKU_CD, KIN, ZEIOFF, KOZA_CD, BIKOU)
    VALUES ('001', 2001, 1, '610', 20000, 20000, '001', '11月分');

-- 得意先請求累計（売上・入金の登録で書かれる行）
INSERT INTO R12_SEIQ (KAISYA_CD, SEQSK_CD, TOKSK_CD, GENBA_CD, SEIQ_YMD, JIGYOU_CD, DEN_BNR_CD, DATA_NO, DENKU_CD, KAZEI_CD,
                      ZEIRIT, ZEIOFF, ZEI, IKKATUZEI, KEIJO_FL) VALUES
    ('001', 'T0001', 'T0001', '',    '20241199', '001', '5', 1001, '501', '01', 10,  15000, 0, 1500, 1),
    ('001', 'T0001', 'T0011', 'G01', '20241199', '001', '5', 1002, '501', '02',  8,   3000, 0,  240, 1),
    ('001', 'T0002', 'T0002', '',    '20241199', '001', '5', 1003, '501', '01', 10,   8000, 0,  800, 1),
    ('001', 'T0001', 'T0001', '',    '20241199', '001', '6', 2001, '610', '',    0, -20000, 0,    0, 1);
