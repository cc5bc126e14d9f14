#!/usr/bin/env bash
# Builds every part, the stand-ins and the tests; loads the database into PostgreSQL and starts
# the SQL Server stand-in; runs the tests under Mono; stops what it started.
# Ends with the line "N passed, N failed"; exits non-zero on any failure.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build BackEnd.slnx -nologo -v q || exit 1
read -r pg_version pg_name _ pg_status _ <<< "$(pg_lsclusters -h | head -n 1)"
bash Database/load.sh "$PWD/tests/seed.sql" || exit 1
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll > /tmp/backend-sqlserver.log 2>&1 &
server=$!
stop() {
    kill "$server" 2>/dev/null
    [ "$pg_status" = online ] || pg_ctlcluster "$pg_version" "$pg_name" stop
}
trap stop EXIT
for _ in $(seq 100); do (echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.1; done
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow -parallel none | tee /tmp/backend-tests.log
status=${PIPESTATUS[0]}
summary=$(grep -Eo 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' /tmp/backend-tests.log | tail -n 1)
total=$(echo "$summary" | sed -E 's/Total: ([0-9]+).*/\1/')
failed=$(echo "$summary" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
skipped=$(echo "$summary" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
echo "$(( ${total:-0} - ${failed:-0} - ${skipped:-0} )) passed, ${failed:-0} failed"
[ "$status" -eq 0 ] && [ -n "$summary" ] && [ "${total:-0}" -gt 0 ]
