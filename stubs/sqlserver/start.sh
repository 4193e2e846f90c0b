#!/usr/bin/env bash
# Stand-in for the SQL Server that holds the source catalog TPGE: starts the machine's PostgreSQL
# in a folder of its own, listening on 127.0.0.1 only, and creates TPGE from tpge.sql.
# Usage: start.sh [DATA.sql ...]  (each data script is loaded into TPGE after the schema)
# Port: SQLSERVER_STANDIN_PORT (55432 when unset). Folder: SQLSERVER_STANDIN_DIR (/tmp/tpge-standin).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${SQLSERVER_STANDIN_PORT:-55432}
dir=${SQLSERVER_STANDIN_DIR:-/tmp/tpge-standin}
bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }

if [ -f "$dir/data/postmaster.pid" ]; then
  as_pg "$bin/pg_ctl" -D "$dir/data" -m immediate stop >/dev/null 2>&1 || true
fi
rm -rf "$dir"
mkdir -p "$dir"
[ "$(id -u)" = 0 ] && chown postgres "$dir"
as_pg "$bin/initdb" -D "$dir/data" -U postgres -A trust >/dev/null
as_pg "$bin/pg_ctl" -D "$dir/data" -l "$dir/server.log" -w \
  -o "-c listen_addresses=127.0.0.1 -p $port -k $dir -c fsync=off" start >/dev/null
psql_tpge() { psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p "$port" -U postgres "$@"; }
psql_tpge -d postgres -c 'CREATE DATABASE "TPGE"'
psql_tpge -d TPGE -f "$here/tpge.sql"
for data in "$@"; do psql_tpge -d TPGE -f "$data"; done
echo "TPGE stand-in listening on 127.0.0.1:$port"
