#!/usr/bin/env bash
# 代替（stand-in）：SQL Server の代わりの PostgreSQL 15 を用意する。
# 入っていなければ入れ、止まっていれば起動し、ロールとデータベース miterio（パスワード miterio、127.0.0.1）を作り、
# stubs/SqlServerStandIn/standin.sql と src/db/*.sql（名前順）を読み込む。何度実行してもよい。
set -e
cd "$(dirname "$0")/.."
if ! command -v pg_ctlcluster >/dev/null; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -q
  apt-get install -y -q --no-install-recommends postgresql
fi
ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | awk -v v="$ver" '$1==v && $2=="main"' | grep -q . || pg_createcluster "$ver" main
pg_lsclusters -h | awk -v v="$ver" '$1==v && $2=="main" {print $4}' | grep -q online || pg_ctlcluster "$ver" main start
for i in $(seq 1 30); do pg_isready -q -h 127.0.0.1 && break; sleep 1; done
su_psql() { runuser -u postgres -- psql -X -q -v ON_ERROR_STOP=1 -tA "$@"; }
[ "$(su_psql -c "SELECT 1 FROM pg_roles WHERE rolname='miterio'")" = 1 ] ||
  su_psql -c "CREATE ROLE miterio LOGIN PASSWORD 'miterio'"
[ "$(su_psql -c "SELECT 1 FROM pg_database WHERE datname='miterio'")" = 1 ] ||
  su_psql -c "CREATE DATABASE miterio OWNER miterio ENCODING 'UTF8' LC_COLLATE 'C' LC_CTYPE 'C' TEMPLATE template0"
export PGPASSWORD=miterio
for f in stubs/SqlServerStandIn/standin.sql src/db/*.sql; do
  [ -f "$f" ] || continue
  PGOPTIONS="-c client_min_messages=warning" psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U miterio -d miterio -f "$f" >/dev/null
done
# WebReport サーバーの代替（データベース webreport と Azurite）
bash stubs/webreport/start.sh
# プリンターの代替（CUPS の cups-pdf キュー PDF）
bash stubs/printer.sh
