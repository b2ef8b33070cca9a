#!/usr/bin/env bash
# Builds the game, its stand-ins, the scripts (bin/Scripts.dll) and the tests, then runs the tests under mono in a virtual X display.
set -euo pipefail
cd "$(dirname "$0")"
# The game names its files with Windows paths; mono maps them, as when the game is started.
export MONO_IOMAP=all
# The scripts first: the tests load the Scripts.dll beside them.
dotnet build 001_Tortevik/src/Scripts.csproj -c Release -nologo -v q
dotnet build 002_Tortevik/tests/Tortevik.Tests.vbproj -c Release -nologo -v q
# The game keeps its state in shared members, so each test class runs in a process of its own.
total=0 errors=0 failed=0 skipped=0 rc=0
for class in $(grep -l -E '<(Fact|Theory)' 002_Tortevik/tests/*.vb | xargs grep -h -o -E '^Public Class \w+' | awk '{print $3}'); do
  out=$(xvfb-run -a mono bin/xunit.console.exe bin/Tortevik.Tests.dll -noappdomain -class "Tortevik.Tests.$class" 2>&1) || rc=1
  echo "$out" | grep -v -E '^\s*(Discover|Start|Finish)|xUnit\.net Console|TEST EXECUTION SUMMARY|Total: [0-9]+, Errors' || true
  line=$(echo "$out" | grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' | tail -1)
  [ -n "$line" ] || { echo "$class: no result"; errors=$((errors + 1)); continue; }
  read t e f s < <(echo "$line" | sed -E 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/')
  echo "  $class: $t tests, $f failed"
  total=$((total + t)) errors=$((errors + e)) failed=$((failed + f)) skipped=$((skipped + s))
done
echo "=== TEST EXECUTION SUMMARY ==="
echo "   Tortevik.Tests  Total: $total, Errors: $errors, Failed: $failed, Skipped: $skipped"
[ "$rc" = 0 ] && [ "$errors" = 0 ] && [ "$failed" = 0 ]
