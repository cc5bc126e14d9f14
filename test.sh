#!/usr/bin/env bash
# Builds everything and starts the example site with the tests' seed rows (site/services.sh:
# PostgreSQL, the SQL Server stand-in, fastcgi-mono-server4 and nginx); runs the tests under
# Mono; stops what it started. Ends with the line "N passed, N failed"; exits non-zero on any
# failure.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
trap 'bash site/services.sh stop' EXIT
bash site/services.sh start "$PWD/tests/seed.sql" || exit 1
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow -parallel none | tee /tmp/backend-tests.log
status=${PIPESTATUS[0]}
summary=$(grep -Eo 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' /tmp/backend-tests.log | tail -n 1)
total=$(echo "$summary" | sed -E 's/Total: ([0-9]+).*/\1/')
failed=$(echo "$summary" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
skipped=$(echo "$summary" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
echo "$(( ${total:-0} - ${failed:-0} - ${skipped:-0} )) passed, ${failed:-0} failed"
[ "$status" -eq 0 ] && [ -n "$summary" ] && [ "${total:-0}" -gt 0 ]
