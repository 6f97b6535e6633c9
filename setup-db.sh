#!/usr/bin/env bash
# Starts the local PostgreSQL and creates the sellebex role and database, the staging table
# (src/Staging.sql) and the DI API stand-in's companies SELLEBEX and EGSB (stubs/SAPbobsCOM/Company.sql,
# made anew each run). Run as root.
set -euo pipefail
cd "$(dirname "$0")"
service postgresql start
su postgres -c "psql -v ON_ERROR_STOP=1 -q" <<'SQL'
SELECT 'CREATE ROLE sellebex LOGIN PASSWORD ''sellebex''' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'sellebex')\gexec
SELECT 'CREATE DATABASE sellebex OWNER sellebex' WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = 'sellebex')\gexec
SQL
export PGPASSWORD=sellebex PGOPTIONS="-c client_min_messages=warning"
psql -h localhost -U sellebex -d sellebex -v ON_ERROR_STOP=1 -q -f src/Staging.sql
for company in SELLEBEX EGSB; do
  psql -h localhost -U sellebex -d sellebex -v ON_ERROR_STOP=1 -q -v company=$company -f stubs/SAPbobsCOM/Company.sql
done
