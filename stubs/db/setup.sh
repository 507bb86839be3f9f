#!/usr/bin/env bash
# Stands in for the host program's database: starts the local PostgreSQL server if it is down,
# creates the role and the database, lays the schema anew and loads the SQL files given.
# Safe to run again. Run as root (or as a user that may run commands as postgres).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
read -r version cluster _ < <(pg_lsclusters -h | head -n 1)
pg_ctlcluster "$version" "$cluster" status >/dev/null || pg_ctlcluster "$version" "$cluster" start
as_postgres() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -qtA "$@"; }
[ "$(as_postgres -c "select 1 from pg_roles where rolname = 'obsanor'")" = 1 ] ||
  as_postgres -c "create role obsanor login password 'obsanor'"
[ "$(as_postgres -c "select 1 from pg_database where datname = 'obsanor'")" = 1 ] ||
  as_postgres -c "create database obsanor owner obsanor"
for file in "$here/schema.sql" "$@"; do
  PGPASSWORD=obsanor psql -h localhost -U obsanor -d obsanor -v ON_ERROR_STOP=1 -q -f "$file"
done
