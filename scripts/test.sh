#!/usr/bin/env bash
# Builds everything, starts the services the tests need, runs every test project under Mono
# with the xunit console runner, and prints the closing line "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build VelsaLia.slnx -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
bash scripts/services.sh start || { echo "0 passed, 1 failed"; exit 1; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe 2>/dev/null)
rm -rf test-results; mkdir -p test-results
for proj in tests/*/; do
  name=$(basename "$proj")
  dll="$proj/bin/Debug/net48/$name.dll"
  [ -f "$dll" ] || continue
  mono "$runner" "$dll" -noshadow -xml "test-results/$name.xml"
done
python3 - <<'PY'
import glob, xml.etree.ElementTree as ET
p = f = 0
for x in glob.glob("test-results/*.xml"):
    for a in ET.parse(x).getroot().iter("assembly"):
        p += int(a.get("passed", 0)); f += int(a.get("failed", 0)) + int(a.get("errors", 0))
print(f"{p} passed, {f} failed")
raise SystemExit(1 if f or not p else 0)
PY
