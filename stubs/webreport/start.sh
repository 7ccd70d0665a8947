#!/usr/bin/env bash
# 代替：WebReport サーバー。データベース webreport（PostgreSQL）を作り、ストレージとして
# Azurite（npm）を 127.0.0.1:10000 で起動する（動いていなければ）。stubs/services.sh から呼ばれる。
set -e
cd "$(dirname "$0")"
[ "$(runuser -u postgres -- psql -X -tA -c "SELECT 1 FROM pg_database WHERE datname='webreport'")" = 1 ] ||
  runuser -u postgres -- psql -X -q -c "CREATE DATABASE webreport OWNER miterio ENCODING 'UTF8' LC_COLLATE 'C' LC_CTYPE 'C' TEMPLATE template0"
PGPASSWORD=miterio PGOPTIONS="-c client_min_messages=warning" psql -X -q -h 127.0.0.1 -U miterio -d webreport -v ON_ERROR_STOP=1 -f webreport.sql >/dev/null
[ -x node_modules/.bin/azurite-blob ] || npm install --no-audit --no-fund --silent >/dev/null
if ! (exec 3<>/dev/tcp/127.0.0.1/10000) 2>/dev/null; then
  mkdir -p /tmp/miterio-azurite
  nohup node_modules/.bin/azurite-blob --blobHost 127.0.0.1 --blobPort 10000 --location /tmp/miterio-azurite --skipApiVersionCheck --silent >/tmp/miterio-azurite.log 2>&1 &
  for i in $(seq 1 30); do (exec 3<>/dev/tcp/127.0.0.1/10000) 2>/dev/null && break; sleep 1; done
fi
