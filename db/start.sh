#!/usr/bin/env bash
# Starts PostgreSQL on 127.0.0.1:${PGPORT:-5433} (installing it with apt-get when it is missing),
# creates the role and database esfa, and loads db/esfa.sql, which drops what was there.
set -euo pipefail
PORT="${PGPORT:-5433}"
DATA="${PGDATA_DIR:-/var/lib/postgresql/cerp01}"
HERE="$(cd "$(dirname "$0")" && pwd)"

if ! ls -d /usr/lib/postgresql/*/bin >/dev/null 2>&1; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
BIN="$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)"
as_postgres() { runuser -u postgres -- "$@"; }

if [ ! -f "$DATA/PG_VERSION" ]; then
    mkdir -p "$DATA" && chown postgres:postgres "$DATA"
    as_postgres "$BIN/initdb" -D "$DATA" -U postgres --auth-local=trust --auth-host=scram-sha-256 >/dev/null
fi
if ! as_postgres "$BIN/pg_ctl" -D "$DATA" status >/dev/null 2>&1; then
    as_postgres "$BIN/pg_ctl" -D "$DATA" -w -l "$DATA/server.log" \
        -o "-p $PORT -c listen_addresses=127.0.0.1 -k /tmp" start >/dev/null
fi
psql_admin() { as_postgres psql -h /tmp -p "$PORT" -U postgres -v ON_ERROR_STOP=1 -q "$@"; }
psql_admin -c "DO \$\$ BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'esfa') THEN CREATE ROLE esfa LOGIN PASSWORD 'esfa'; END IF; END \$\$;"
psql_admin -tc "SELECT 1 FROM pg_database WHERE datname = 'esfa'" | grep -q 1 || psql_admin -c "CREATE DATABASE esfa OWNER esfa"
PGPASSWORD=esfa psql -h 127.0.0.1 -p "$PORT" -U esfa -d esfa -v ON_ERROR_STOP=1 -q -f "$HERE/esfa.sql"
echo "PostgreSQL listo en 127.0.0.1:$PORT, base esfa"
