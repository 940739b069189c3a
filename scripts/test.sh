#!/usr/bin/env bash
# The project's one test command: installs what is missing (Mono, PostgreSQL), builds the
# libraries, the tests and the SQL Server stand-in, starts the services, runs the tests under
# Mono and stops the services again.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
"$root/scripts/install.sh"
dotnet build "$root/tests/Tests.vbproj" -nologo -v q -clp:"ErrorsOnly;NoSummary"
trap '"$root/scripts/services.sh" stop' EXIT
"$root/scripts/services.sh" start
runner=$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: *//')/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe
cd "$root/tests/bin/Debug/net48"
status=0
mono "$runner" Tests.dll -parallel none -xml "${OACS_RUN:-/tmp/oacs-run}/results.xml" "$@" || status=$?
python3 - "${OACS_RUN:-/tmp/oacs-run}/results.xml" <<'PY' || true
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find('assembly')
print(f"tests: {a.get('passed')} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {a.get('skipped')} skipped")
PY
exit $status
