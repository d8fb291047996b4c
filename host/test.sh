#!/usr/bin/env bash
# Builds and starts the site (host/start.sh), runs the tests in tests/ against it, then stops it.
set -u
top=$(cd "$(dirname "$0")/.." && pwd)
cd "$top"
bash host/start.sh || { bash host/stop.sh; exit 1; }
dotnet test tests/Tests.vbproj -nologo
rc=$?
bash host/stop.sh
exit $rc
