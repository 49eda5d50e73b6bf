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
# Each project's results are streamed (TeamCity messages) and counted from the log: Mono's runner can hang
# while it unloads the tests' application domain after the last test, so a runner still there 60 s after
# it reported "Finished:" is ended, and a project that never reported it counts as a failure.
for proj in tests/*/; do
  name=$(basename "$proj")
  dll="$proj/bin/Debug/net48/$name.dll"
  [ -f "$dll" ] || continue
  log="test-results/$name.log"
  timeout 2700 mono "$runner" "$dll" -noshadow -teamcity >"$log" 2>&1 &
  pid=$!
  while kill -0 "$pid" 2>/dev/null; do
    if grep -q "^  Finished: " "$log"; then
      for i in $(seq 60); do kill -0 "$pid" 2>/dev/null || break; sleep 1; done
      kill -9 "$pid" 2>/dev/null
      break
    fi
    sleep 2
  done
  wait "$pid" 2>/dev/null
  grep -v "^##teamcity\[\(flow\|testSuite\|testStarted\|testFinished\)" "$log"
done
python3 - <<'PY'
import glob
p = f = 0
for log in glob.glob("test-results/*.log"):
    text = open(log, errors="replace").read()
    done = text.count("##teamcity[testFinished ")
    failed = text.count("##teamcity[testFailed ")
    skipped = text.count("##teamcity[testIgnored ")
    p += done - failed - skipped; f += failed
    if "\n  Finished: " not in text:
        print(log + ": the runner did not finish"); f += 1
print(f"{p} passed, {f} failed")
raise SystemExit(1 if f or not p else 0)
PY
