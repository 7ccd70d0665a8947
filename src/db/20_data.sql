-- =====================================================================================
-- 20_data.sql : 起動に必要な初期データ（会社・事業所・利用者・プログラム・運用設定・採番・課税区分・伝区・品種）
-- 二度読み込んでも害がないよう ON CONFLICT DO NOTHING とする。
-- ログイン例 : 001 0001 T01 PC01（会社コード 入力者 端末 端末名）
-- =====================================================================================

-- 会社
INSERT INTO M02_KAISYA (KAISYA_CD, KAISYA_NM, POST_NO, ADR1, ADR2, TELNO, FAXNO, TAXINVOICE_NO)
VALUES ('001', 'サンプル商事株式会社', '100-0001', '東京都千代田区千代田1-1', 'サンプルビル3階',
        '03-0000-0001', '03-0000-0002', 'T1234567890123')
ON CONFLICT DO NOTHING;

-- 口座（事業所の振込先）
INSERT INTO M24_KOZA (KAISYA_CD, KOZA_CD, KOZA_NM, KOZA_SYU, KOZA_NO)
VALUES ('001', '001', 'サンプル銀行 本店', '普通', '1234567')
ON CONFLICT DO NOTHING;

-- 事業所
INSERT INTO M20_JIGYOUSYO (KAISYA_CD, JIGYOU_CD, JIGYOU_NM, JIGYOU_RM, PRINT_MOJI1, KOZA_CD_1)
VALUES ('001', '001', '本社', '本社', '毎度ありがとうございます。', '001')
ON CONFLICT DO NOTHING;

-- 利用者（担当者）: 入力者 0001 は事業所 001 に所属
INSERT INTO M29_TANTO (KAISYA_CD, TAN_CD, TAN_NM, TAN_RM, JIGYOU_CD)
VALUES ('001', '0001', '管理者', '管理者', '001')
ON CONFLICT DO NOTHING;

-- プログラムマスタ（タイトルメニューを兼ねる）
INSERT INTO C12_PROGRAM (KAISYA_CD, PG_ID, PG_NM, EXE_NM, SIYO_FL, MENU_NM, MENU_SEQ) VALUES
    ('001', 'D11',  '売上入力',   'FkHb_D11.exe', 1, '売上', 1),
    ('001', 'DL18', '請求書発行', 'MiteRio.exe',  1, '請求', 1),
    ('001', 'D71',  '入金入力',   'FkHb_D71.exe', 1, '請求', 2)
ON CONFLICT DO NOTHING;

-- 運用設定（FK01_Init が読む）
INSERT INTO C11_UNYO (KAISYA_CD, UNYO_CD, UNYO_VALUE, UNYO_RM) VALUES
    ('001', 'WEB_REPORT_OPTION',     '0',   'WebReport 連携（1 = あり。契約した会社だけが 1 にする）'),
    ('001', 'TAX_LAST_LINE_NO',      '900', '売上伝票の消費税行の先頭行No'),
    ('001', 'KNSK_INIT_JIGYOU',      '1',   '検索の初期事業所（1 = ログイン事業所）'),
    ('001', 'ZEI_CD',                'ZEI', '消費税の商品コード'),
    ('001', 'RIREKI_KBN',            '1',   '売上履歴（1 = 書く）'),
    ('001', 'HIWARI_TNK_HSU_HOU',    '0',   '日割単価の端数処理（0 = 日割単価を先に丸める）'),
    ('001', 'INP_MIN_YMD',           '',    '入力可能年月日自（'''' = 制限なし）'),
    ('001', 'INP_MAX_YMD',           '',    '入力可能年月日至（'''' = 制限なし）'),
    ('001', 'AKAKUROTENKI_KBN',      '0',   '赤黒転記（1 = あり）'),
    ('001', 'SUR_SYOSU_DISP',        '2',   '数量の表示小数桁'),
    ('001', 'TANKA_SYOSU_DISP',      '2',   '単価の表示小数桁'),
    ('001', 'TANKA_SYOSU_CALC',      '4',   '単価の計算小数桁')
ON CONFLICT DO NOTHING;

-- 採番（伝票分類ごと）: '5' 売上、'B' 出荷、'6' 入金
INSERT INTO C16_SAIBAN (KAISYA_CD, DEN_BNR_CD, SAIBAN_HOU, DATA_NO, DEN_NO, MIN_NO, MAX_NO) VALUES
    ('001', '5', 0, 0, 0, 1, 999999998),
    ('001', 'B', 0, 0, 0, 1, 999999998),
    ('001', '6', 0, 0, 0, 1, 999999998)
ON CONFLICT DO NOTHING;

-- 課税区分と税率（10% と 軽減 8%）。税率は日付ごとに M01_KAZEI_BD が持つので名前には入れない
INSERT INTO M01_KAZEI_HD (KAZEI, KAZEI_RM, ZEIBUN, ZEIRIT_KBN) VALUES
    ('01', '課税',     1, ''),
    ('02', '軽減税率', 1, '※')
ON CONFLICT DO NOTHING;
INSERT INTO M01_KAZEI_BD (KAZEI, TEKIYO_YMD, ZEIRIT) VALUES
    ('01', '20140401', 8),
    ('01', '20191001', 10),
    ('02', '20191001', 8)
ON CONFLICT DO NOTHING;

-- 伝区（売上の伝票分類 '5'）: コードで名指しされる使用料と消費税行（CLS_D11_Uri・FK23Uri）
INSERT INTO C06_DENKU (KAISYA_CD, DENKU_CD, DENKU_RM, GENKAKE_FL, URIK_FUGO, SUR_FUGO, ZAIK_FUGO) VALUES
    ('001', '510', '通常使用料',           1, 1, 1, -1),
    ('001', '520', '通常使用料(前番含む)', 1, 1, 1, -1),
    ('001', '961', '消費税',               1, 1, 0, 0),
    ('001', '971', '消費税(現金)',         2, 1, 0, 0),
    ('001', '991', '請求一括税',           1, 1, 0, 0)
ON CONFLICT DO NOTHING;

-- 品種（品種分類 FKDef.genmHinSyuBnr ごとに 1 つ）
INSERT INTO M62_HIN_SYU (KAISYA_CD, HIN_SYU_CD, HIN_SYU_RM, HIN_SYU_BNR) VALUES
    ('001', '000', '販売',         0),
    ('001', '061', '滅損',         61),
    ('001', '081', 'システム使用', 81),
    ('001', '091', 'レンタル売上', 91),
    ('001', '101', '一括',         101),
    ('001', '102', '日極一括',     102),
    ('001', '111', '日極',         111),
    ('001', '121', '月極',         121),
    ('001', '141', '月極日割',     141),
    ('001', '151', '月極切替',     151)
ON CONFLICT DO NOTHING;
