#!/usr/bin/env bash
# Starts a local MariaDB for UsageMonitor on 127.0.0.1:3306 with sql_mode=MSSQL (Form1 quotes names in [ ]),
# loads schema.sql and adds the row for this computer's name. Data, socket and log in $USAGEMONITOR_DB.
set -e
here=$(cd "$(dirname "$0")" && pwd)
dir=${USAGEMONITOR_DB:-/tmp/usagemonitor-db}
sock=$dir/mysqld.sock
if ! mariadb-admin -S "$sock" ping >/dev/null 2>&1; then
  mkdir -p "$dir"
  [ -d "$dir/data/mysql" ] || mariadb-install-db --user=root --datadir="$dir/data" >"$dir/install.log" 2>&1
  mariadbd --user=root --datadir="$dir/data" --socket="$sock" --port=3306 --bind-address=127.0.0.1 \
    --sql-mode=MSSQL >"$dir/log" 2>&1 &
  for _ in $(seq 60); do mariadb-admin -S "$sock" ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -S "$sock" <"$here/schema.sql"
mariadb -S "$sock" -e "INSERT IGNORE INTO usagemonitor.computers (computer) VALUES (@@hostname)"
