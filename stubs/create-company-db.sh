#!/usr/bin/env bash
# Creates the stand-in SAP Business One company database on the local PostgreSQL (run as root): the role that
# App.config names, the database, SAP's own tables (SAPbobsCOM/company.sql), then the product's schema.
# Usage: create-company-db.sh [database], default SBO_RENTEVIO. An existing database of that name is replaced.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
db=${1:-SBO_RENTEVIO}
as_postgres() { runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 "$@"; }
as_postgres -c "DO \$\$ BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'sboadmin') THEN
  CREATE ROLE sboadmin LOGIN CREATEDB PASSWORD 'sboadmin'; END IF; END \$\$;"
as_postgres -c "DROP DATABASE IF EXISTS \"$db\" WITH (FORCE)" -c "CREATE DATABASE \"$db\" OWNER sboadmin"
PGPASSWORD=sboadmin psql -q -v ON_ERROR_STOP=1 -h localhost -U sboadmin -d "$db" \
  -f "$here/SAPbobsCOM/company.sql" -f "$here/../001_RentevioAvataxEventService/src/Schema.sql"
