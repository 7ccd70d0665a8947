#!/usr/bin/env bash
# 全体をビルドしてテストを実行する。最後の行は「N passed, N failed」。
set -e
cd "$(dirname "$0")/.."
bash tools/setup.sh
[ -f stubs/services.sh ] && bash stubs/services.sh
dotnet build tests/MiteRio.Tests/MiteRio.Tests.vbproj -c Debug -v q -nologo
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe
out=$(mktemp -d)
set +e
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/MiteRio.Tests/bin/Debug/net48/MiteRio.Tests.dll -noshadow -xml "$out/result.xml"
rc=$?
set -e
python3 - "$out/result.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().find("assembly")
    p, f = int(a.get("passed")), int(a.get("failed")) + int(a.get("errors", "0"))
except Exception:
    p, f = 0, 1
print(f"{p} passed, {f} failed")
PY
exit $rc
