#!/bin/bash
# PostgreSQL 15 for the project database (stands in for the SQL Server the code names).
#   bash database/pg.sh start   makes the cluster if missing, starts it on 127.0.0.1:5432, and
#                               loads a fresh database efacturacion from database/*.sql
#   bash database/pg.sh stop    stops it
# Runs as root; the server runs as the postgres OS user.
set -euo pipefail

PGBIN=${PGBIN:-/usr/lib/postgresql/15/bin}
PGDATA=${EFACT_PGDATA:-/var/tmp/efact-pg/data}
PGRUN=$(dirname "$PGDATA")/run
PGLOG=$(dirname "$PGDATA")/postgresql.log
PGPORT=5432
DB=efacturacion
DBUSER=efacturacion
DBPASS=efacturacion
DIR=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
LC_COLLATE=C
export PGOPTIONS="-c client_min_messages=warning"

como_postgres() { runuser -u postgres -- "$@"; }

detener() {
    if [ -f "$PGDATA/postmaster.pid" ]; then
        como_postgres "$PGBIN/pg_ctl" -D "$PGDATA" -m fast -w stop >/dev/null || true
    fi
}

iniciar() {
    # A Debian cluster on the same port would hold 5432.
    pg_ctlcluster 15 main stop >/dev/null 2>&1 || true

    mkdir -p "$(dirname "$PGDATA")"
    chown postgres:postgres "$(dirname "$PGDATA")"
    mkdir -p "$PGRUN"
    chown postgres:postgres "$PGRUN"

    if [ ! -s "$PGDATA/PG_VERSION" ]; then
        rm -rf "$PGDATA"
        como_postgres "$PGBIN/initdb" -D "$PGDATA" -U postgres -E UTF8 --locale=C.UTF-8 \
            --auth-local=peer --auth-host=scram-sha-256 >/dev/null
        cat >>"$PGDATA/postgresql.conf" <<EOF
listen_addresses = '127.0.0.1'
port = $PGPORT
unix_socket_directories = '$PGRUN'
password_encryption = 'scram-sha-256'
EOF
        cat >"$PGDATA/pg_hba.conf" <<EOF
local   all   postgres                  peer
local   all   all                       scram-sha-256
host    all   all       127.0.0.1/32    scram-sha-256
EOF
    fi

    if ! como_postgres "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null 2>&1; then
        como_postgres "$PGBIN/pg_ctl" -D "$PGDATA" -l "$PGLOG" -w -t 60 start >/dev/null
    fi

    local psql_admin=(runuser -u postgres -w PGOPTIONS -- "$PGBIN/psql" -h "$PGRUN" -p "$PGPORT" -d postgres -X -q -v ON_ERROR_STOP=1)
    "${psql_admin[@]}" <<EOF
DO \$\$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = '$DBUSER') THEN
        CREATE ROLE $DBUSER LOGIN PASSWORD '$DBPASS';
    ELSE
        ALTER ROLE $DBUSER LOGIN PASSWORD '$DBPASS';
    END IF;
END
\$\$;
DROP DATABASE IF EXISTS $DB WITH (FORCE);
CREATE DATABASE $DB OWNER $DBUSER ENCODING 'UTF8' TEMPLATE template0;
EOF

    local f
    for f in "$DIR"/*.sql; do
        [ -e "$f" ] || continue
        PGPASSWORD=$DBPASS "$PGBIN/psql" -h 127.0.0.1 -p "$PGPORT" -U "$DBUSER" -d "$DB" \
            -X -q -v ON_ERROR_STOP=1 -f "$f" >/dev/null
    done
    echo "PostgreSQL en 127.0.0.1:$PGPORT, base $DB cargada ($PGDATA)"
}

case "${1:-}" in
    start) iniciar ;;
    stop) detener ;;
    *) echo "uso: bash database/pg.sh start|stop" >&2; exit 2 ;;
esac
