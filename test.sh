#!/bin/bash
# Builds everything and runs the tests (xunit under Mono); starts the sites first when the admin
# site does not answer. Ends with a line "N passed, N failed".
cd "$(dirname "$0")"
./build.sh || exit 1
curl -sf -o /dev/null -m 30 "${BXCMS_ADMIN_URL:-http://127.0.0.1:8080/}login.aspx" || ./start.sh || exit 1
cd tests
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe bin/Tests.dll -noshadow "$@" | tee /tmp/bxcms-tests.log
rc=${PIPESTATUS[0]}
total=$(grep -o "Total: [0-9]*" /tmp/bxcms-tests.log | awk '{s+=$2} END {print s+0}')
bad=$(grep -oE "(Errors|Failed): [0-9]*" /tmp/bxcms-tests.log | awk '{s+=$2} END {print s+0}')
skipped=$(grep -o "Skipped: [0-9]*" /tmp/bxcms-tests.log | awk '{s+=$2} END {print s+0}')
[ "$total" -gt 0 ] || rc=1
echo "$((total - bad - skipped)) passed, $bad failed"
exit $rc
