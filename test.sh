#!/usr/bin/env bash
# Builds the whole solution and runs every test assembly under Mono inside xvfb-run.
# Ends with one line: "N passed, N failed".
set -u
cd "$(dirname "$0")"
dotnet build uMark.sln -c Release -nologo -v q || { echo "build failed"; echo "0 passed, 1 failed"; exit 1; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all
passed=0; failed=0; status=0
for dll in 001_FilterEffects/tests/bin/Release/net48/FilterEffects.Tests.dll 002_uMark/tests/bin/Release/net48/uMark.Tests.dll; do
  log=$(mktemp)
  xvfb-run -a mono "$runner" "$dll" -noappdomain -parallel none 2>&1 | tee "$log"
  [ "${PIPESTATUS[0]}" -eq 0 ] || status=1
  line=$(grep -E '^ *=== TEST EXECUTION SUMMARY ===' -A 50 "$log" | grep -E 'Total: [0-9]+' | tail -1)
  if [ -z "$line" ]; then status=1; failed=$((failed + 1)); else
    total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line")
    bad=$(( $(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line") + $(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line") ))
    skip=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
    passed=$((passed + total - bad - skip)); failed=$((failed + bad))
  fi
  rm -f "$log"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && exit $status || exit 1
