#!/usr/bin/env bash
# Oracle stand-in: no Oracle server can be had, so MariaDB runs in its Oracle mode
# (SYSDATE, ROWNUM, NVL, TO_CHAR) on 127.0.0.1:3307 with its data in .data/ of the checkout,
# gets TO_DATE and TRUNC from oracle-functions.sql and a fresh database "cas" from db/schema.sql.
set -eu
top=$(cd "$(dirname "$0")/.." && pwd)
data="$top/.data/mysql"
sock="$top/.data/mysqld.sock"
sql() { mariadb --protocol=socket -S "$sock" -uroot "$@"; }
if ! sql -e 'SELECT 1' >/dev/null 2>&1; then
  if [ ! -d "$data/mysql" ]; then
    mkdir -p "$data"
    mariadb-install-db --user=root --datadir="$data" --auth-root-authentication-method=normal >/dev/null
  fi
  mariadbd --user=root --datadir="$data" --socket="$sock" --pid-file="$top/.data/mysqld.pid" \
    --port=3307 --bind-address=127.0.0.1 --skip-name-resolve --sql-mode=ORACLE \
    --lower-case-table-names=1 --log-error="$top/.data/mysqld.log" &
  for _ in $(seq 60); do sql -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
fi
sql -e "DROP DATABASE IF EXISTS cas; CREATE DATABASE cas;
  CREATE USER IF NOT EXISTS 'cas'@'127.0.0.1' IDENTIFIED BY 'cas';
  GRANT ALL ON cas.* TO 'cas'@'127.0.0.1';"
sql cas < "$top/stubs/oracle-functions.sql"
sql cas < "$top/db/schema.sql"
