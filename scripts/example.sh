#!/usr/bin/env bash
# Runs the example: installs what is missing, builds it, starts the services, runs it under Mono
# and stops the services again.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
"$root/scripts/install.sh"
dotnet build "$root/example/Example.vbproj" -nologo -v q -clp:"ErrorsOnly;NoSummary"
trap '"$root/scripts/services.sh" stop' EXIT
"$root/scripts/services.sh" start
cd "$root/example/bin/Debug/net48"
mono Example.exe
