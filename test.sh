#!/usr/bin/env bash
# Builds the whole suite and runs every part's tests under Mono (windows under Xvfb), with the
# stand-ins the tests need running; ends with the line "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all LANG=en_US.UTF-8
# The password that 008's own connection logs in with; the other parts' settings take it too.
export SQLSERVER_PASSWORD="${SQLSERVER_PASSWORD:-<db-password>}"
dotnet build Suite.sln -v q -nologo || exit 1
stubs/SqlServer/sqlserver.sh stop
stubs/SqlServer/sqlserver.sh start medishopdb=002_BITool/db/medishopdb.sql eptregdb=005_EPTRegLib/db/rle_tables.sql antennadb=004_SupportAntenna/db/schema.sql || exit 1
trap 'stubs/SqlServer/sqlserver.sh stop' EXIT
log=$(mktemp)
xvfb-run -a dotnet test Suite.sln --no-build -m:1 --blame-hang-timeout 10m --blame-hang-dump-type none 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
rm -f "$log"
echo "$passed passed, $failed failed"
[ "$rc" -eq 0 ] && [ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
