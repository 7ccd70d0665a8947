-- 40_dl18.sql : 請求書発行（DL18）の共通部品だけが使う表（権限・排他）。何度読み込んでもよい。

-- 利用者別プログラム権限（FK01_GetKengen）。KENGEN 0 = なし、1 = 照会のみ、2 = 修正可
CREATE TABLE IF NOT EXISTS C17_USER_KENGEN (
    KAISYA_CD  CHAR(3)  NOT NULL,
    INPMAN     CHAR(10) NOT NULL,
    PG_ID      CHAR(10) NOT NULL,
    KENGEN     INT      NOT NULL DEFAULT 0,
    PRIMARY KEY (KAISYA_CD, INPMAN, PG_ID)
);

-- プログラムの排他（FK01_FncEntry_PGID）。HAITA_PG_ID が他の端末で起動中なら PG_ID は起動できない
CREATE TABLE IF NOT EXISTS C18_PG_HAITA (
    PG_ID       CHAR(10) NOT NULL,
    HAITA_PG_ID CHAR(10) NOT NULL,
    PRIMARY KEY (PG_ID, HAITA_PG_ID)
);

-- 見本のログイン（001 / 0001）の権限
INSERT INTO C17_USER_KENGEN (KAISYA_CD, INPMAN, PG_ID, KENGEN) VALUES
    ('001', '0001', 'DL18', 2),
    ('001', '0001', 'D11',  2),
    ('001', '0001', 'D71',  2)
ON CONFLICT DO NOTHING;

-- 請求締処理（LU10）の実行中は、他の端末で売上・入金の入力を起動しない
INSERT INTO C18_PG_HAITA (PG_ID, HAITA_PG_ID) VALUES
    ('D11', 'LU10'),
    ('D71', 'LU10')
ON CONFLICT DO NOTHING;
