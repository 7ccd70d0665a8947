#!/usr/bin/env bash
# 代替（stand-in）：プリンター。CUPS を起動し、cups-pdf のキュー "PDF" を作る。
# 印刷したものは PDF ファイルになる（cups-pdf の出力先、root なら /root/PDF など）。stubs/services.sh から呼ばれる。
set -e
if ! command -v cupsd >/dev/null || [ ! -e /usr/lib/cups/backend/cups-pdf ]; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -q
  apt-get install -y -q --no-install-recommends cups cups-client printer-driver-cups-pdf
fi
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  (service cups start >/dev/null 2>&1 || cupsd) || true
  for i in $(seq 1 30); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 1; done
fi
if ! lpstat -v PDF >/dev/null 2>&1; then
  lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
  lpadmin -d PDF
fi
