#!/bin/bash
# Starts PostgreSQL and (re)creates the APS stand-in: database aps_dsql, login role aps whose
# search_path is dbo, and the tables and rows of aps_dsql.sql.
set -euo pipefail
cd "$(dirname "$0")"
service postgresql start >/dev/null
for i in $(seq 30); do runuser -u postgres -- pg_isready -q && break; sleep 1; done
runuser -u postgres -- psql -qtAc "SELECT 1 FROM pg_roles WHERE rolname = 'aps'" | grep -q 1 ||
    runuser -u postgres -- psql -qc "CREATE ROLE aps LOGIN PASSWORD 'aps'"
runuser -u postgres -- psql -qc "ALTER ROLE aps SET search_path = dbo"
runuser -u postgres -- psql -qtAc "SELECT 1 FROM pg_database WHERE datname = 'aps_dsql'" | grep -q 1 ||
    runuser -u postgres -- createdb -O aps aps_dsql
PGPASSWORD=aps psql -q -h 127.0.0.1 -U aps -d aps_dsql -v ON_ERROR_STOP=1 -f aps_dsql.sql
