#!/usr/bin/env bash
# Installs from Debian's packages what the build, the tests and the example need and this machine
# lacks: Mono (the tests and the example run under it) and a PostgreSQL server.
set -euo pipefail
missing=()
command -v mono >/dev/null || missing+=(mono-complete)
ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1 || missing+=(postgresql)
if [ ${#missing[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
fi
