#!/bin/bash
# Installs MariaDB where it is missing, starts it on 127.0.0.1:3307 with its data in db/data,
# and creates the database "inventory" from db/schema.sql on its first run.
set -e
cd "$(dirname "$0")"
if ! command -v mariadbd >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
if [ ! -d data/mysql ]; then
  mariadb-install-db --user=root --datadir="$PWD/data" --lower-case-table-names=1 \
    --auth-root-authentication-method=normal >/dev/null
fi
DB="mariadb --protocol=tcp -h127.0.0.1 -P3307 -uroot"
if ! $DB -e "select 1" >/dev/null 2>&1; then
  mariadbd --user=root --datadir="$PWD/data" --bind-address=127.0.0.1 --port=3307 \
    --socket="$PWD/data/mariadb.sock" --lower-case-table-names=1 --log-error="$PWD/data/error.log" >/dev/null 2>&1 &
  for i in $(seq 30); do $DB -e "select 1" >/dev/null 2>&1 && break; sleep 1; done
fi
if $DB -e "CREATE DATABASE inventory" 2>/dev/null; then
  $DB inventory < schema.sql
fi
