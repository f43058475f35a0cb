#!/bin/bash
# Starts the PostgreSQL stand-in for the system's SQL Server databases on 127.0.0.1 (its own port
# and data folder), creates the database and loads schema.sql. Safe to run again: the cluster is
# reused and the schema is loaded anew. The setting EXPORTACAO_DB points the library at it.
set -e
PORT=${EXPORTACAO_DB_PORT:-55432}
DATA=${EXPORTACAO_DB_DATA:-/tmp/exportacao-pg}
BIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
HERE=$(cd "$(dirname "$0")" && pwd)
as_postgres() { if [ "$(id -u)" = 0 ]; then su postgres -s /bin/sh -c "$1"; else sh -c "$1"; fi; }

if [ ! -s "$DATA/PG_VERSION" ]; then
    mkdir -p "$DATA"
    [ "$(id -u)" = 0 ] && chown postgres "$DATA"
    as_postgres "$BIN/initdb -D $DATA -U postgres -A trust" >/dev/null
fi
# Autovacuum is off so no statistics gather mid-run: plans, and the order of unordered rows, stay the same.
if ! as_postgres "$BIN/pg_ctl -D $DATA status" >/dev/null 2>&1; then
    as_postgres "$BIN/pg_ctl -D $DATA -l $DATA/server.log -w -o '-p $PORT -k /tmp -c listen_addresses=127.0.0.1 -c autovacuum=off' start" >/dev/null
fi
PSQL="psql -h 127.0.0.1 -p $PORT -U postgres -v ON_ERROR_STOP=1 -q"
$PSQL -d postgres -tAc "select 1 from pg_database where datname = 'exportacao'" | grep -q 1 || $PSQL -d postgres -c "create database exportacao"
PGOPTIONS="-c client_min_messages=warning" $PSQL -d exportacao -f "$HERE/schema.sql"
echo "database stand-in ready: Host=127.0.0.1;Port=$PORT;Username=postgres;Database=exportacao"
