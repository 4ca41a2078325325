#!/usr/bin/env bash
# Starts PostgreSQL (standing in for the school's SQL Server) on 127.0.0.1 in a temporary folder,
# creates the database planodeturma from src/schema.sql, runs the given command with
# PLANODETURMA_DB set to its connection string, then stops the server.
# Usage: bash scripts/db.sh <command> [args...]
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)

if ! ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
port=${PLANODETURMA_PORT:-55432}
dir=$(mktemp -d)

# The server refuses to run as root.
as_postgres() { if [ "$(id -u)" = 0 ]; then su postgres -s /bin/sh -c "$1"; else sh -c "$1"; fi; }
[ "$(id -u)" = 0 ] && chown postgres "$dir"

as_postgres "'$bin/initdb' -D '$dir/data' -A trust -U postgres -E UTF8 --locale=C.UTF-8" >/dev/null
as_postgres "'$bin/pg_ctl' -D '$dir/data' -o \"-h 127.0.0.1 -p $port -k '$dir'\" -l '$dir/log' -w start" >/dev/null
trap "as_postgres \"'$bin/pg_ctl' -D '$dir/data' -m fast stop\" >/dev/null; rm -rf '$dir'" EXIT

"$bin/psql" -q -h 127.0.0.1 -p "$port" -U postgres -c "create database planodeturma" >/dev/null
"$bin/psql" -q -h 127.0.0.1 -p "$port" -U postgres -d planodeturma -v ON_ERROR_STOP=1 -f "$root/src/schema.sql" >/dev/null

export PLANODETURMA_DB="Host=127.0.0.1;Port=$port;Database=planodeturma;Username=postgres"
"$@"
