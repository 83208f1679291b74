#!/usr/bin/env bash
# Starts MariaDB on 127.0.0.1:3306 with db/my.cnf, makes the user "report" (password "report")
# and the database "shop" from db/schema.sql, unless it is already there.
set -e
here=$(cd "$(dirname "$0")" && pwd)
data=${REPORT_DB_DATA:-/tmp/report-db}
if ! mariadb-admin --socket=/tmp/report-db.sock -uroot ping >/dev/null 2>&1; then
  if [ ! -d "$data/mysql" ]; then
    mariadb-install-db --defaults-file="$here/my.cnf" --datadir="$data" --user="$(whoami)" --auth-root-authentication-method=socket >/dev/null
  fi
  mariadbd --defaults-file="$here/my.cnf" --datadir="$data" --user="$(whoami)" >"$data.log" 2>&1 &
  for _ in $(seq 60); do
    mariadb-admin --socket=/tmp/report-db.sock -uroot ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mariadb --socket=/tmp/report-db.sock -uroot <<SQL
CREATE USER IF NOT EXISTS 'report'@'localhost' IDENTIFIED BY 'report';
CREATE USER IF NOT EXISTS 'report'@'127.0.0.1' IDENTIFIED BY 'report';
GRANT ALL ON *.* TO 'report'@'localhost';
GRANT ALL ON *.* TO 'report'@'127.0.0.1';
SQL
if ! mariadb --socket=/tmp/report-db.sock -uroot -e "USE shop" 2>/dev/null; then
  mariadb --socket=/tmp/report-db.sock -uroot -e "CREATE DATABASE shop"
  mariadb --socket=/tmp/report-db.sock -uroot shop < "$here/schema.sql"
fi
