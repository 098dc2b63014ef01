#!/usr/bin/env bash
# PostgreSQL 15 + PostGIS from Debian on 127.0.0.1:5432: database "backend" (user backend, password
# backend) holding Postgres/sql/schema.sql, and database "carto" for the CARTO stand-in. May be run again.
set -euo pipefail
cd "$(dirname "$0")/../.."
dpkg -s postgresql-15-postgis-3 >/dev/null 2>&1 || apt-get install -y -qq postgresql postgresql-15-postgis-3 >/dev/null
pg_lsclusters -h | grep -q '^15 *main' || pg_createcluster 15 main >/dev/null
pg_lsclusters -h | grep -q '^15 *main.*online' || pg_ctlcluster 15 main start
for i in $(seq 1 30); do pg_isready -q -h 127.0.0.1 -p 5432 && break; sleep 1; done
pg_isready -h 127.0.0.1 -p 5432
psql_su() { su postgres -c "PGOPTIONS='-c client_min_messages=warning' psql -X -q -v ON_ERROR_STOP=1 $*"; }
# Creates a user and a database of that name (password = name) with PostGIS, if missing.
create_db() {
  su postgres -c "psql -X -tAc \"select 1 from pg_roles where rolname='$1'\"" | grep -q 1 ||
    psql_su -c "\"create role $1 login password '$1'\""
  su postgres -c "psql -X -tAc \"select 1 from pg_database where datname='$1'\"" | grep -q 1 ||
    psql_su -c "\"create database $1 owner $1\""
  psql_su -d "$1" -c "\"create extension if not exists postgis\""
}
create_db backend
create_db carto  # the CARTO stand-in's own database (stubs/carto)
PGPASSWORD=backend PGOPTIONS="-c client_min_messages=warning" psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U backend -d backend -f Postgres/sql/schema.sql
echo "PostgreSQL ready on 127.0.0.1:5432"
