#!/usr/bin/env bash
# Builds the three parts and the tests, starts what the tests use, runs them on Mono.
# Ends with the plain line "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build alrotix.sln -nologo -v q
bash 001_alrotix/copy-lib.sh >/dev/null
bash scripts/db.sh start
bash scripts/web.sh start
runner="$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: *//')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
set +e
timeout 1800 mono "$runner" tests/alrotix.Tests/bin/Debug/net48/alrotix.Tests.dll -parallel none | tee .test.log
set -e
summary=$(grep -E 'Total: [0-9]+' .test.log | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
rm -f .test.log
echo "$((total - failed - errors - skipped)) passed, $((failed + errors)) failed"
[ "$((failed + errors))" -eq 0 ] && [ "$total" -gt 0 ]
