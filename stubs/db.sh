#!/usr/bin/env bash
# Stand-in for the host's database server: starts the PostgreSQL 15 cluster if it is down, gives the user postgres
# the password that the stand-in's connection logs in with, and creates the database shopaid afresh from shopaid.sql.
set -euo pipefail
sql=$(readlink -f "$(dirname "$0")/shopaid.sql")
pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
cd /tmp
su postgres -c "psql -q -c \"ALTER USER postgres PASSWORD 'postgres'\" -c 'DROP DATABASE IF EXISTS shopaid WITH (FORCE)' -c 'CREATE DATABASE shopaid'"
su postgres -c "psql -q -v ON_ERROR_STOP=1 -d shopaid" < "$sql"
