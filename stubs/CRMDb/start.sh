#!/usr/bin/env bash
# Starts the CRM add-ins' database: a MariaDB server on 127.0.0.1 (port $CRMDB_PORT, default 21183;
# data in $CRMDB_DIR, default /tmp/crmdb) in sql_mode ANSI_QUOTES, loads crm.sql and names it in the
# system odbc.ini through the MariaDB ODBC driver: DSN addinCRM.Maximizer (database maximizer) and
# addinCRM.NAV (database nav), user crm, password crmpass. Run as root; a running server is reused.
set -euo pipefail
cd "$(dirname "$0")"
dir=${CRMDB_DIR:-/tmp/crmdb}
port=${CRMDB_PORT:-21183}
ping() { mariadb-admin --protocol=tcp -h127.0.0.1 -P"$port" -uroot ping >/dev/null 2>&1; }
if ! ping; then
  mkdir -p "$dir"
  [ -d "$dir/data/mysql" ] || mariadb-install-db --user=root --datadir="$dir/data" --auth-root-authentication-method=normal >"$dir/install.log" 2>&1
  setsid mariadbd --no-defaults --user=root --datadir="$dir/data" --bind-address=127.0.0.1 --port="$port" \
    --socket="$dir/mysqld.sock" --pid-file="$dir/mysqld.pid" --sql-mode=ANSI_QUOTES >"$dir/server.log" 2>&1 < /dev/null &
  for i in $(seq 1 60); do ping && break; sleep 0.5; done
fi
mariadb --protocol=tcp -h127.0.0.1 -P"$port" -uroot < crm.sql
for db in Maximizer NAV; do
  odbcinst -i -s -l -r >/dev/null <<INI
[addinCRM.$db]
Driver=MariaDB Unicode
Server=127.0.0.1
Port=$port
Database=${db,,}
INI
done
