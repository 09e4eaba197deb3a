#!/usr/bin/env bash
# Installs what is needed, builds, starts the site on a fresh database (start.sh), then runs the
# Visual Basic tests, which reach that database and the site on 127.0.0.1:$PORT (8080 unless set).
set -euo pipefail
cd "$(dirname "$0")"
FRESH_DATABASE=1 bash start.sh
export SITE_URL=http://127.0.0.1:${PORT:-8080}
dotnet build tests/Tests.vbproj -c Release -nologo -v q
status=0
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Tests.dll | tee .run/tests.log || status=$?
# The runner's summary, as "N passed, N failed".
awk '/Total:/ { gsub(",", ""); print $3 - $5 - $7 - $9 " passed, " $5 + $7 " failed" }' .run/tests.log
exit $status
