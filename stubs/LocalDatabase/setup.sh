#!/usr/bin/env bash
# Stand-in for the local MySQL database that LocalDataRoute talks to (see get_data.sql): makes, on
# this machine's MariaDB, database `00` with the get_data procedure, a local company database made
# from 001_root/src/Database/company_schema.sql, and a user for them. Safe to run again.
#
#   eval "$(bash stubs/LocalDatabase/setup.sh)"   # exports ROOT_LOCAL_STUB_MYSQL, ROOT_LOCAL_STUB_DATABASE
#
# It does not set ROOT_LOCAL_MYSQL itself: once that is set, every request of the VB library goes to
# the local database instead of the command server. Set ROOT_LOCAL_MYSQL="$ROOT_LOCAL_STUB_MYSQL"
# for the runs that should take the local route.
# Settings: ROOT_LOCAL_STUB_DATABASE (the company database, root_local). Progress goes to stderr.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
schema="$here/../../001_root/src/Database/company_schema.sql"
company="${ROOT_LOCAL_STUB_DATABASE:-root_local}"
say() { echo "setup.sh: $*" >&2; }

if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  command -v mariadbd >/dev/null 2>&1 || command -v mysqld >/dev/null 2>&1 || { say "MariaDB is not installed (bash install-deps.sh)"; exit 1; }
  say "starting MariaDB"
  service mariadb start >&2 2>&1 || service mysql start >&2 2>&1 || true
  if ! mariadb-admin ping --silent >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld 2>/dev/null || true
    (nohup mysqld_safe --user=mysql >/dev/null 2>&1 &)
  fi
  for _ in $(seq 1 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 0.5; done
  mariadb-admin ping --silent >/dev/null 2>&1 || { say "MariaDB did not start"; exit 1; }
fi

mariadb -e "CREATE DATABASE IF NOT EXISTS \`00\` CHARACTER SET utf8mb4;
  CREATE DATABASE IF NOT EXISTS \`$company\` CHARACTER SET utf8mb4;"
mariadb "00" <"$here/get_data.sql"
mariadb "$company" <"$schema"
for host in localhost 127.0.0.1; do
  mariadb -e "CREATE USER IF NOT EXISTS 'root_local'@'$host' IDENTIFIED BY 'root_local';
    GRANT EXECUTE, SELECT ON \`00\`.* TO 'root_local'@'$host';
    GRANT ALL PRIVILEGES ON \`$company\`.* TO 'root_local'@'$host';"
done
say "database 00 with get_data, company database $company"
echo "export ROOT_LOCAL_STUB_MYSQL='Server=127.0.0.1;Port=3306;User ID=root_local;Password=root_local;Database=00'"
echo "export ROOT_LOCAL_STUB_DATABASE=$company"
