#!/usr/bin/env bash
# Starts a private MariaDB (Debian's mariadb-server) as a plain process on 127.0.0.1:3344 with
# lower_case_table_names=1, database iaccess_ts and user iaccess with the code's default password
# (TS_Database defaults in 003_telvetix/src/mdlComune.vb). A new database gets db/schema.sql.
# sql_mode is MySQL 5.6's server default (not strict): the schema upgrade (mdlUpdates 10101) turns a
# nullable column NOT NULL before it fills the NULLs, which a strict server refuses.
# Usage: db/mariadb.sh [start|stop] [DATADIR]   (DATADIR defaults to .build/mariadb in the repo)
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
MODE=start
case "${1:-}" in start|stop) MODE=$1; shift ;; esac
DATA=$(realpath -m "${1:-$ROOT/.build/mariadb}")
SOCK=$DATA/mysqld.sock
ME=$(id -un)
sql() { mariadb --no-defaults --protocol=socket -S "$SOCK" -u "$ME" "$@"; }
up() { mariadb-admin --no-defaults --protocol=socket -S "$SOCK" -u "$ME" ping >/dev/null 2>&1; }

if [ "$MODE" = stop ]; then
  up && mariadb-admin --no-defaults --protocol=socket -S "$SOCK" -u "$ME" shutdown
  exit 0
fi

# a server already answering on the port (another checkout's) serves as it is
if ! up && mariadb-admin --no-defaults -h 127.0.0.1 -P 3344 -u iaccess -p'<db-password>' ping >/dev/null 2>&1; then
  echo "MariaDB already on 127.0.0.1:3344"; exit 0
fi

if ! up; then
  mkdir -p "$DATA"
  if [ ! -d "$DATA/db/mysql" ]; then
    # The socket account named after the calling user is the admin account of this server.
    mariadb-install-db --no-defaults --datadir="$DATA/db" --user="$ME" --auth-root-socket-user="$ME" \
      --skip-test-db --lower-case-table-names=1 >"$DATA/install.log" 2>&1 \
      || { cat "$DATA/install.log" >&2; exit 1; }
  fi
  # mariadbd refuses to run as root unless told to with --user=root.
  setsid mariadbd --no-defaults --datadir="$DATA/db" --socket="$SOCK" --pid-file="$DATA/mysqld.pid" \
    --bind-address=127.0.0.1 --port=3344 --lower-case-table-names=1 --skip-name-resolve --sql-mode=NO_ENGINE_SUBSTITUTION \
    --user="$ME" --log-error="$DATA/mariadb.err" </dev/null >/dev/null 2>&1 &
  for _ in $(seq 60); do up && break; sleep 0.5; done
  up || { tail -n 20 "$DATA/mariadb.err" >&2; exit 1; }
fi

NEW=$(sql -N -e "SELECT COUNT(*) = 0 FROM information_schema.SCHEMATA WHERE SCHEMA_NAME = 'iaccess_ts'")
sql -e "CREATE DATABASE IF NOT EXISTS iaccess_ts CHARACTER SET utf8 COLLATE utf8_general_ci;
  CREATE USER IF NOT EXISTS 'iaccess'@'127.0.0.1' IDENTIFIED BY '<db-password>';
  CREATE USER IF NOT EXISTS 'iaccess'@'localhost' IDENTIFIED BY '<db-password>';
  GRANT ALL PRIVILEGES ON *.* TO 'iaccess'@'127.0.0.1';
  GRANT ALL PRIVILEGES ON *.* TO 'iaccess'@'localhost';"
if [ "$NEW" = 1 ]; then
  sql iaccess_ts <"$ROOT/db/schema.sql" || { sql -e "DROP DATABASE iaccess_ts"; exit 1; }
fi
echo "MariaDB on 127.0.0.1:3344 (data $DATA)"
