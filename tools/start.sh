#!/usr/bin/env bash
# 請求書発行（DL18）を起動する。引数：会社コード 入力者 端末 端末名（省略時は見本のログイン）
set -e
cd "$(dirname "$0")/.."
bash tools/setup.sh
[ -f stubs/services.sh ] && bash stubs/services.sh
dotnet build src/MiteRio.vbproj -c Debug -v q -nologo
# 他のプログラムの代わり（stubs/SuiteProgram）を作り、出力フォルダに FkHb_<ID>.exe として複写する
dotnet build stubs/SuiteProgram/SuiteProgram.vbproj -c Debug -v q -nologo
args=("$@"); [ ${#args[@]} -eq 0 ] && args=(001 0001 T01 PC01)
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a -s "-screen 0 1280x1024x24" mono src/bin/Debug/net48/MiteRio.exe "${args[@]}"
else
  exec mono src/bin/Debug/net48/MiteRio.exe "${args[@]}"
fi
