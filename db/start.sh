#!/usr/bin/env bash
# Starts MariaDB for POSMySQL on 127.0.0.1:3307 (the port the library falls back to), with the
# database promise, the user the library names and the schema. Safe to run again.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
data=${POSMYSQL_DB_DIR:-/var/tmp/posmysql-db}
sock=$data/mariadb.sock
if ! mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1; then
  if [ ! -d "$data/mysql" ]; then
    mkdir -p "$data"
    mariadb-install-db --user=root --datadir="$data" >"$data/install.log" 2>&1
  fi
  setsid mariadbd --user=root --datadir="$data" --socket="$sock" --pid-file="$data/mariadb.pid" \
    --port=3307 --bind-address=127.0.0.1 --log-error="$data/error.log" </dev/null >/dev/null 2>&1 &
  for _ in $(seq 60); do
    mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mariadb --socket="$sock" -uroot <<'SQL'
CREATE DATABASE IF NOT EXISTS promise;
CREATE USER IF NOT EXISTS 'YOUR_DB_USER'@'localhost' IDENTIFIED BY 'YOUR_DB_PASSWORD';
CREATE USER IF NOT EXISTS 'YOUR_DB_USER'@'127.0.0.1' IDENTIFIED BY 'YOUR_DB_PASSWORD';
GRANT ALL ON promise.* TO 'YOUR_DB_USER'@'localhost';
GRANT ALL ON promise.* TO 'YOUR_DB_USER'@'127.0.0.1';
SQL
mariadb --socket="$sock" -uroot promise <"$here/schema.sql"
