#!/bin/bash
# Builds everything, starts the site on a fresh test database, runs every test under Mono,
# stops what it started and ends with "N passed, N failed".
cd "$(dirname "$0")"
./stop.sh
PG_DB=inspect_test ./start.sh --background --fresh-db || { ./stop.sh; exit 1; }
trap ./stop.sh EXIT
dotnet build tests/UIInspectWeb.Tests.vbproj -nologo -v q -o .run/tests || exit 1
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
  .run/tests/UIInspectWeb.Tests.dll -xml .run/tests/results.xml
rc=$?
total=$(grep -o 'total="[0-9]*"' .run/tests/results.xml | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' .run/tests/results.xml | head -1 | tr -dc 0-9)
echo "$((${total:-0} - ${failed:-0})) passed, ${failed:-0} failed"
[ "$rc" = 0 ] && [ "${total:-0}" -gt 0 ]
