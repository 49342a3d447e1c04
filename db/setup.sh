#!/usr/bin/env bash
# Brings up the MariaDB database the library reads: installs the server and its ODBC driver when
# missing, starts it on 127.0.0.1 with lower-case table names, and loads geodatasource.sql.
set -e
cd "$(dirname "$0")"
missing=""
for p in mariadb-server odbc-mariadb unixodbc; do
  dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
printf '[mysqld]\nbind-address = 127.0.0.1\nport = 3306\nlower_case_table_names = 1\n' > /etc/mysql/mariadb.conf.d/99-geodatasource.cnf
if mariadb-admin ping >/dev/null 2>&1; then
  [ "$(mariadb -N -e 'SELECT @@lower_case_table_names')" = 1 ] || service mariadb restart >/dev/null
else
  service mariadb start >/dev/null
fi
for i in $(seq 60); do
  mariadb-admin ping >/dev/null 2>&1 && break
  sleep 1
done
mariadb < geodatasource.sql
