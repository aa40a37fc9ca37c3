#!/usr/bin/env bash
# Runs every test against a throwaway PostgreSQL server on 127.0.0.1.
set -eu
cd "$(dirname "$0")"
PG=/usr/lib/postgresql/15/bin
PORT=${PGTEST_PORT:-55432}
DATA=$(mktemp -d)
AS=()
if [ "$(id -u)" = 0 ]; then chown postgres "$DATA"; AS=(runuser -u postgres --); fi
"${AS[@]}" "$PG/initdb" -D "$DATA/db" -U postgres -A trust >/dev/null
"${AS[@]}" "$PG/pg_ctl" -D "$DATA/db" -o "-h 127.0.0.1 -p $PORT -k $DATA" -l "$DATA/log" -w start >/dev/null
trap '"${AS[@]}" "$PG/pg_ctl" -D "$DATA/db" -m fast stop >/dev/null; rm -rf "$DATA"' EXIT
"$PG/psql" -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p "$PORT" -U postgres -d postgres -f Processors/Schema.sql
export SERVICES_CONNECTION_STRING="Host=127.0.0.1;Port=$PORT;Username=postgres;Database=postgres"
dotnet test tests
