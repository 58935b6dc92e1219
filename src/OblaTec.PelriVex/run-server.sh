#!/usr/bin/env bash
# Starts the PelriVex server on a local MariaDB: creates the database cluster in a data folder on
# the first run (schema and first portal rows from *.sql), starts MariaDB on a Unix socket
# there, then runs the server from the build output (dotnet build first).
#   PELRIVEX_DATA  data folder (default: src/OblaTec.PelriVex/.data)
#   PELRIVEX_PORT  HTTP port on 127.0.0.1 (default: the Port setting, 8090)
#   PELRIVEX_DB_ONLY=1  only start the database and return (for the tests)
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
root="$(cd "$here/../.." && pwd)"
data="${PELRIVEX_DATA:-$here/.data}"
sock="$data/mysqld.sock"
portal="5e0b7c1a-3d64-4f0e-9a51-2c8f4d7e6b13"
mkdir -p "$data"

sql() { mariadb --protocol=socket --socket="$sock" -u root "$@"; }

if [ ! -d "$data/db/mysql" ]; then
  mariadb-install-db --no-defaults --datadir="$data/db" --user="$(id -un)" --auth-root-authentication-method=socket \
    --lower-case-table-names=1 --skip-test-db > "$data/install.log" 2>&1
fi
if ! sql -e "SELECT 1" >/dev/null 2>&1; then
  mariadbd --no-defaults --datadir="$data/db" --socket="$sock" --skip-networking --user="$(id -un)" \
    --lower-case-table-names=1 --pid-file="$data/mysqld.pid" --log-error="$data/mysqld.err" > "$data/mysqld.out" 2>&1 &
  for i in $(seq 1 60); do sql -e "SELECT 1" >/dev/null 2>&1 && break; sleep 0.5; done
fi
if ! sql -e "USE pelrivex" >/dev/null 2>&1; then
  sql -e "CREATE DATABASE pelrivex"
  sql pelrivex < "$here/pelrivex-schema.sql"
  sql pelrivex -e "SET @portal_guid='$portal'; SOURCE $here/pelrivex-portal.sql;"
fi
export PELRIVEX_CONNECT="Driver={MariaDB Unicode};Socket=$sock;Database=pelrivex;User=root"
echo "database up: $PELRIVEX_CONNECT"
[ "${PELRIVEX_DB_ONLY:-}" = 1 ] && exit 0

args=(--portal="$portal" --connect="$PELRIVEX_CONNECT")
[ -n "${PELRIVEX_PORT:-}" ] && args+=(--port="$PELRIVEX_PORT")
exec mono "$root/out/OblaTec.PelriVex.exe" "${args[@]}"
