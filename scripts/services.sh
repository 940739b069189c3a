#!/usr/bin/env bash
# Starts or stops what the tests and the example talk to: a scratch PostgreSQL server (loopback
# only) loaded with the project's database code, and the SQL Server stand-in in front of it.
# start first installs what is missing and builds the stand-in.
#   scripts/services.sh start | stop
# Settings: OACS_PG_PORT (55432), OACS_TDS_PORT (11433), OACS_RUN (scratch folder, /tmp/oacs-run).
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
run=${OACS_RUN:-/tmp/oacs-run}
export OACS_PG_PORT=${OACS_PG_PORT:-55432} OACS_TDS_PORT=${OACS_TDS_PORT:-11433}
export OACS_PG_CONNECTION="Host=127.0.0.1;Port=$OACS_PG_PORT;Username=postgres;Database=oacs_server"
pgbin=$(ls -d /usr/lib/postgresql/*/bin 2>/dev/null | sort -V | tail -n 1)
as_postgres() { if [ "$(id -u)" = 0 ]; then su postgres -s /bin/bash -c "$*"; else bash -c "$*"; fi; }
psql_run() { "$pgbin/psql" -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p "$OACS_PG_PORT" -U postgres "$@"; }

stop() {
    if [ -f "$run/tds.pid" ]; then kill "$(cat "$run/tds.pid")" 2>/dev/null || true; rm -f "$run/tds.pid"; fi
    if [ -f "$run/pg/postmaster.pid" ]; then as_postgres "'$pgbin/pg_ctl' -D '$run/pg' -m fast -w stop" >/dev/null; fi
}

wait_port() {
    for _ in $(seq 1 100); do
        (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0
        sleep 0.2
    done
    echo "nothing listens on port $1" >&2; return 1
}

start() {
    stop
    "$root/scripts/install.sh"
    dotnet build "$root/stubs/TdsServer/TdsServer.vbproj" -c Release -nologo -v q -clp:"ErrorsOnly;NoSummary"
    rm -rf "$run"; mkdir -p "$run"; chmod 777 "$run"
    as_postgres "'$pgbin/initdb' -D '$run/pg' -U postgres -A trust" >/dev/null
    as_postgres "'$pgbin/pg_ctl' -D '$run/pg' -l '$run/pg.log' -w -o \"-h 127.0.0.1 -p $OACS_PG_PORT -k '$run'\" start" >/dev/null
    psql_run -d postgres -c "CREATE DATABASE oacs_server"
    psql_run -d oacs_server -f "$root/stubs/TdsServer/tsql.sql" -f "$root/db/main/main.sql"
    # The company database's scripts, one row each in the main database's script tables (it has no triggers or views).
    psql_run -d oacs_server <<SQL
\set script \`cat "$root/db/company/tables.sql"\`
INSERT INTO oacs.OACS_SCRIPTTABE (Table_Script) VALUES (:'script');
\set script \`cat "$root/db/company/functions.sql"\`
INSERT INTO oacs.OACS_FUNCTION_SCRIPT_TABALE (Udf_Function) VALUES (:'script');
\set script \`cat "$root"/db/company/procedures-*.sql\`
INSERT INTO oacs.OACS_PROCEDURE_SCRIPT_TABLE (Prc_Procedure) VALUES (:'script');
SQL
    dotnet "$root/stubs/TdsServer/bin/Release/net10.0/TdsServer.dll" >"$run/tds.log" 2>&1 &
    echo $! >"$run/tds.pid"
    wait_port "$OACS_TDS_PORT"
}

"$1"
