#!/usr/bin/env bash
# 全部品のビルドと全テスト: build.proj で全プロジェクトをビルドし、各 tests/ の xunit テストを Mono で実行する。
# 引数 build のときはビルドだけ行う。
set -eu
cd "$(dirname "$0")"
dotnet build build.proj -nologo -v q
[ "${1:-}" = build ] && exit 0
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
export MONO_IOMAP=all
status=0
for dll in */tests/bin/Debug/net48/*.Tests.dll; do
  xvfb-run -a mono "$runner" "$dll" -noshadow -xml "${dll%.dll}.xml" || status=1
done
# xunit の結果 XML を合計して 1 行で示す
python3 - */tests/bin/Debug/net48/*.Tests.xml <<'PY'
import sys, xml.etree.ElementTree as ET
t = f = s = 0
for p in sys.argv[1:]:
    for a in ET.parse(p).getroot().iter("assembly"):
        t += int(a.get("total")); f += int(a.get("failed")) + int(a.get("errors", 0)); s += int(a.get("skipped"))
print(f"{t - f - s} passed, {f} failed, {s} skipped")
PY
exit $status
