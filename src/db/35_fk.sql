-- 35_fk.sql : FK08（単価）・FK23Uri（継続売上）の SQL が使い、10_schema.sql にない列。
-- 日付は char(8) 'yyyyMMdd'。10_schema.sql の後に読み込む（何度読み込んでもよい）。

-- 単品交換：交換前・交換後の日付（FK23Uri.MakeSqlRead_SyukkaData の締日時点の規格）
ALTER TABLE IF EXISTS D09_TANPIN_KOKAN ADD COLUMN IF NOT EXISTS KOKAN_YMD_MAE char(8) NOT NULL DEFAULT '';
ALTER TABLE IF EXISTS D09_TANPIN_KOKAN ADD COLUMN IF NOT EXISTS KOKAN_YMD_ATO char(8) NOT NULL DEFAULT '';
