#!/bin/bash
# Crea de nuevo la base de datos NOMBRE (por defecto "ahora") para el rol ahora/ahora y carga
# db/*.sql en orden de nombre. El rol y la base se crean como el usuario postgres del sistema;
# los objetos se cargan como ahora por TCP en 127.0.0.1, con contraseña.
# Uso: bash db/crear.sh [NOMBRE]
set -euo pipefail
NOMBRE="${1:-ahora}"
DIR="$(cd "$(dirname "$0")" && pwd)"

comoPostgres() {
    if [ "$(id -un)" = postgres ]; then "$@"
    elif command -v runuser >/dev/null; then runuser -u postgres -- "$@"
    else su postgres -c "$(printf '%q ' "$@")"
    fi
}

cd /tmp
comoPostgres psql -X -q -v ON_ERROR_STOP=1 -d postgres <<SQL
SET client_min_messages = warning;
SELECT 'CREATE ROLE ahora' WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'ahora') \gexec
ALTER ROLE ahora LOGIN PASSWORD 'ahora';
DROP DATABASE IF EXISTS "$NOMBRE" WITH (FORCE);
CREATE DATABASE "$NOMBRE" OWNER ahora ENCODING 'UTF8' TEMPLATE template0;
SQL

for FICHERO in "$DIR"/*.sql; do
    PGPASSWORD=ahora psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U ahora -d "$NOMBRE" -f "$FICHERO"
done
