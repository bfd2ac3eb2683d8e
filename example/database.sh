#!/usr/bin/env bash
# Starts Debian's PostgreSQL cluster on 127.0.0.1 (port 5432) and loads the example database anew.
set -euo pipefail
read -r version cluster _ < <(pg_lsclusters -h | head -n 1)
pg_ctlcluster "$version" "$cluster" status > /dev/null || pg_ctlcluster "$version" "$cluster" start
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
SET client_min_messages TO warning;
ALTER USER postgres PASSWORD 'postgres';
DROP DATABASE IF EXISTS northwind;
CREATE DATABASE northwind;
SQL
su postgres -c "psql -q -v ON_ERROR_STOP=1 -d northwind" < "$(dirname "$0")/northwind.sql"
