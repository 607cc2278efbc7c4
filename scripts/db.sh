#!/usr/bin/env bash
# MariaDB stands in for SQL Server: installs it when missing, starts it on 127.0.0.1:3307 with its own
# data folder, and loads a fresh gmaestra database with the schema and the stand-in's SQL.
set -euo pipefail
cd "$(dirname "$0")/.."
DATA=${GMAESTRA_DB_DIR:-/var/tmp/gmaestra-mariadb}
SOCK=$DATA/mariadb.sock
if ! command -v mariadbd >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
if ! mariadb-admin --socket="$SOCK" -uroot ping >/dev/null 2>&1; then
  if [ ! -d "$DATA/data/mysql" ]; then
    mkdir -p "$DATA/data"
    mariadb-install-db --user=root --datadir="$DATA/data" --auth-root-authentication-method=socket >/dev/null
  fi
  mariadbd --user=root --datadir="$DATA/data" --socket="$SOCK" --bind-address=127.0.0.1 --port=3307 \
    --skip-name-resolve --log-error="$DATA/error.log" --pid-file="$DATA/mariadb.pid" >/dev/null 2>&1 &
  for i in $(seq 60); do mariadb-admin --socket="$SOCK" -uroot ping >/dev/null 2>&1 && break; sleep 1; done
  mariadb-admin --socket="$SOCK" -uroot ping
fi
sql() { mariadb --socket="$SOCK" -uroot --default-character-set=utf8mb4 "$@"; }
sql <<'SQL'
DROP DATABASE IF EXISTS gmaestra;
CREATE DATABASE gmaestra CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'gmaestra'@'%' IDENTIFIED BY 'gmaestra';
GRANT ALL ON gmaestra.* TO 'gmaestra'@'%';
SQL
sql gmaestra < src/Database/schema.sql
sql gmaestra < stubs/ebook.sql
