#!/usr/bin/env bash
# Builds everything (CatObjects.sln) and runs every test project under Mono with xunit's console
# runner, started from the test's own folder (the program looks for its tables and schema beside
# the running executable); ends with one line "N passed, N failed" and a non-zero exit when a test
# or the build fails.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build CatObjects.sln -nologo -v q
RUNNER="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472"
passed=0; failed=0; rc=0
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  dir="$(dirname "$dll")"; out="$(mktemp)"
  cp "$RUNNER"/xunit.* "$dir"/
  (cd "$dir" && xvfb-run -a mono xunit.console.exe "$(basename "$dll")" -noappdomain) | tee "$out" || rc=1
  t=$(grep -oE 'Total: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+' || echo 0)
  f=$(grep -oE 'Failed: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+' || echo 0)
  s=$(grep -oE 'Skipped: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+' || echo 0)
  e=$(grep -oE 'Errors: [0-9]+' "$out" | tail -1 | grep -oE '[0-9]+' || echo 0)
  passed=$((passed + t - f - s)); failed=$((failed + f + e))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ] && [ "$rc" -eq 0 ]
