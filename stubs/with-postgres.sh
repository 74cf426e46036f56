#!/usr/bin/env bash
# Stand-in for SQL Server: starts a private PostgreSQL 15 cluster for one command, in a fresh
# temporary folder, listening only on a Unix socket there. It loads stubs/sqlserver.sql and the
# schema src/CSMsgFLow.sql, exports DataSource and TCDataSource, runs the command and stops the
# cluster afterwards, passing on the command's exit code.
#   usage: stubs/with-postgres.sh COMMAND [ARG...]
set -eu
here=$(cd "$(dirname "$0")" && pwd)
bin=/usr/lib/postgresql/15/bin
dir=$(mktemp -d)
chown postgres "$dir"
as_pg() { runuser -u postgres -- "$@"; }
stop() {
    as_pg "$bin/pg_ctl" -D "$dir/data" -m immediate stop >/dev/null 2>&1 || true
    rm -rf "$dir"
}
trap stop EXIT
as_pg "$bin/initdb" -D "$dir/data" -U postgres --auth=trust -E UTF8 --locale=C >/dev/null
as_pg "$bin/pg_ctl" -D "$dir/data" -l "$dir/server.log" -w \
    -o "-c listen_addresses='' -c unix_socket_directories='$dir' -c DateStyle='ISO, MDY' -c fsync=off" start >/dev/null
psql() { PGOPTIONS="-c client_min_messages=warning" as_pg "$bin/psql" -h "$dir" -U postgres -v ON_ERROR_STOP=1 -q "$@"; }
psql -d postgres -c "CREATE DATABASE csmsgflow"
psql -d postgres -c "ALTER DATABASE csmsgflow SET search_path = dbo, public"
psql -d csmsgflow <"$here/sqlserver.sql"
psql -d csmsgflow <"$here/../src/CSMsgFLow.sql"
export DataSource="Host=$dir;Database=csmsgflow;Username=postgres"
export TCDataSource="$DataSource"
set +e
"$@"
exit $?
