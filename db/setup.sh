#!/bin/bash
# Starts PostgreSQL 15 (cluster 15/main), creates the role and database named in
# src/App.config's ConnectionString if they are missing, and loads db/FinacleIntegration.sql.
# Run as root; loading the file again resets every table to its seed rows.
set -euo pipefail
cd "$(dirname "$0")"

if ! command -v pg_ctlcluster >/dev/null; then
    apt-get install -y postgresql-15 >/dev/null
fi
pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start

as_postgres() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtA $*"; }
for _ in $(seq 1 30); do as_postgres "-c 'SELECT 1'" >/dev/null 2>&1 && break; sleep 1; done

if [ "$(as_postgres "-c \"SELECT 1 FROM pg_roles WHERE rolname = 'finacle'\"")" != "1" ]; then
    as_postgres "-c \"CREATE ROLE finacle LOGIN PASSWORD 'finacle'\""
fi
if [ "$(as_postgres "-c \"SELECT 1 FROM pg_database WHERE datname = 'finacleintegration'\"")" != "1" ]; then
    as_postgres "-c 'CREATE DATABASE finacleintegration OWNER finacle'"
fi
PGPASSWORD=finacle PGOPTIONS='-c client_min_messages=warning' psql -h 127.0.0.1 -U finacle -d finacleintegration -v ON_ERROR_STOP=1 -q -f FinacleIntegration.sql
