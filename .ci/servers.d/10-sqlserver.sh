#!/usr/bin/env bash
# SQL Server stand-in (stubs/sqlserver/tds_server.py, Python 3 stdlib) on 127.0.0.1:1433 for TaskLog,
# ErrorLogger's AdoNetAppender and DAL.SQLServerHandler. Databases are SQLite files, one per catalog:
# /var/tmp/backend/sqlserver/<catalog>.db; each is given Tasks/sql/Tasks.sql and GarveTix/sql/Integration.sql
# when first opened.
# May be run again: what already runs is left alone.
set -euo pipefail
cd "$(dirname "$0")/../.."
dir=/var/tmp/backend/sqlserver

answers() { timeout 3 bash -c 'exec 3<>/dev/tcp/127.0.0.1/1433' 2>/dev/null; }
if answers; then echo "sqlserver: already answering on 127.0.0.1:1433"; exit 0; fi

mkdir -p "$dir"
nohup python3 stubs/sqlserver/tds_server.py --host 127.0.0.1 --port 1433 --dir "$dir" \
  --init "$PWD/Tasks/sql/Tasks.sql" "$PWD/GarveTix/sql/Integration.sql" >"$dir/server.log" 2>&1 &
echo $! >"$dir/server.pid"
for _ in $(seq 1 30); do answers && { echo "sqlserver: stand-in answering on 127.0.0.1:1433, databases in $dir"; exit 0; }; sleep 1; done
echo "sqlserver: stand-in did not answer on 127.0.0.1:1433 (see $dir/server.log)" >&2; exit 1
