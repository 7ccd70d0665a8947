-- 代替（stand-in）：SQL Server の T-SQL をそのまま PostgreSQL 15 で動かすための関数と演算子。
-- stubs/services.sh が src/db/*.sql より先に読み込む。何度読み込んでもよい（CREATE OR REPLACE）。
-- 文の書き換えが要るもの（TOP n、WITH (UPDLOCK)、CONVERT(VARCHAR, x, 121)、UPDATE … FROM の結合）は
-- stubs/SqlServerStandIn/StandInSql.vb が受け持つ。

-- ISNULL(x, y)：x が NULL なら y（型は両方に合う型）
CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2)';
-- ISNULL(整数, '')：SQL Server は '' を整数 0 に変換する
CREATE OR REPLACE FUNCTION isnull(integer, text) RETURNS integer
    LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, CASE WHEN btrim($2) = '''' THEN 0 ELSE $2::integer END)';

-- SPACE(n)：空白 n 文字
CREATE OR REPLACE FUNCTION space(integer) RETURNS text
    LANGUAGE sql IMMUTABLE STRICT AS 'SELECT repeat('' '', $1)';

-- GETDATE()：サーバーの現在日時（SQL Server の datetime と同じくミリ秒まで）
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp(3)
    LANGUAGE sql VOLATILE AS 'SELECT clock_timestamp()::timestamp(3)';

-- 文字列の '+' 連結。NULL が混じれば NULL。CHAR(n) の後ろの空白も SQL Server と同じく残す。
CREATE OR REPLACE FUNCTION standin_concat(text, text) RETURNS text
    LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 || $2';
CREATE OR REPLACE FUNCTION standin_concat(bpchar, text) RETURNS text
    LANGUAGE sql IMMUTABLE STRICT AS 'SELECT concat($1, $2)';
CREATE OR REPLACE FUNCTION standin_concat(text, bpchar) RETURNS text
    LANGUAGE sql IMMUTABLE STRICT AS 'SELECT concat($1, $2)';
CREATE OR REPLACE FUNCTION standin_concat(bpchar, bpchar) RETURNS text
    LANGUAGE sql IMMUTABLE STRICT AS 'SELECT concat($1, $2)';
DO $$
DECLARE l text; r text;
BEGIN
    FOREACH l IN ARRAY ARRAY['text', 'bpchar'] LOOP
        FOREACH r IN ARRAY ARRAY['text', 'bpchar'] LOOP
            IF NOT EXISTS (SELECT 1 FROM pg_operator
                           WHERE oprname = '+' AND oprleft = l::regtype AND oprright = r::regtype) THEN
                EXECUTE format('CREATE OPERATOR + (LEFTARG = %s, RIGHTARG = %s, FUNCTION = standin_concat)', l, r);
            END IF;
        END LOOP;
    END LOOP;
END $$;

-- 文字列と数値の比較：SQL Server は文字列の側を数値に変換して比べる（例 KAISYA_CD = 001）
CREATE OR REPLACE FUNCTION standin_cmp(text, numeric) RETURNS integer
    LANGUAGE sql IMMUTABLE STRICT AS 'SELECT CASE WHEN $1::numeric < $2 THEN -1 WHEN $1::numeric > $2 THEN 1 ELSE 0 END';
CREATE OR REPLACE FUNCTION standin_cmp(numeric, text) RETURNS integer
    LANGUAGE sql IMMUTABLE STRICT AS 'SELECT -standin_cmp($2, $1)';
DO $$
DECLARE s text; n text; o text; i int; f text;
    ops text[] := ARRAY['=', '<>', '<', '>', '<=', '>='];
    tests text[] := ARRAY['= 0', '<> 0', '< 0', '> 0', '<= 0', '>= 0'];
    names text[] := ARRAY['eq', 'ne', 'lt', 'gt', 'le', 'ge'];
BEGIN
    FOREACH s IN ARRAY ARRAY['text', 'bpchar'] LOOP
        FOREACH n IN ARRAY ARRAY['integer', 'bigint', 'numeric'] LOOP
            FOR i IN 1..6 LOOP
                f := format('standin_%s_%s_%s', names[i], s, n);
                EXECUTE format('CREATE OR REPLACE FUNCTION %s(%s, %s) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT '
                               'AS ''SELECT standin_cmp($1::text, $2::numeric) %s''', f, s, n, tests[i]);
                f := format('standin_%s_%s_%s', names[i], n, s);
                EXECUTE format('CREATE OR REPLACE FUNCTION %s(%s, %s) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT '
                               'AS ''SELECT standin_cmp($1::numeric, $2::text) %s''', f, n, s, tests[i]);
                IF NOT EXISTS (SELECT 1 FROM pg_operator
                               WHERE oprname = ops[i] AND oprleft = s::regtype AND oprright = n::regtype) THEN
                    EXECUTE format('CREATE OPERATOR %s (LEFTARG = %s, RIGHTARG = %s, FUNCTION = standin_%s_%s_%s)',
                                   ops[i], s, n, names[i], s, n);
                END IF;
                IF NOT EXISTS (SELECT 1 FROM pg_operator
                               WHERE oprname = ops[i] AND oprleft = n::regtype AND oprright = s::regtype) THEN
                    EXECUTE format('CREATE OPERATOR %s (LEFTARG = %s, RIGHTARG = %s, FUNCTION = standin_%s_%s_%s)',
                                   ops[i], n, s, names[i], n, s);
                END IF;
            END LOOP;
        END LOOP;
    END LOOP;
END $$;
