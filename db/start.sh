#!/usr/bin/env bash
# Starts the MariaDB server that QAReports runs on: installs Debian's mariadb-server where it is missing,
# starts it on this machine only (127.0.0.1 and a socket) with lower_case_table_names=1, and makes the
# database qareports anew from src/Schema.sql. Safe to run again: a running server is kept.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
data=${QAREPORTS_DB_DIR:-/var/lib/qareports-db}
port=${QAREPORTS_DB_PORT:-3306}
sock=$data/mysqld.sock

if ! command -v mariadbd >/dev/null; then
  apt-get update && apt-get install -y mariadb-server
fi
if ! mariadb-admin --socket="$sock" ping >/dev/null 2>&1; then
  mkdir -p "$data"
  [ -d "$data/mysql" ] || mariadb-install-db --no-defaults --user=root --datadir="$data" --lower-case-table-names=1 >"$data/install.log"
  nohup mariadbd --no-defaults --user=root --datadir="$data" --socket="$sock" --bind-address=127.0.0.1 --port="$port" --lower-case-table-names=1 >"$data/server.log" 2>&1 &
  for _ in $(seq 60); do mariadb-admin --socket="$sock" ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb --socket="$sock" <<SQL
DROP DATABASE IF EXISTS qareports;
CREATE DATABASE qareports;
CREATE USER IF NOT EXISTS 'qareports'@'localhost' IDENTIFIED BY 'qareports';
CREATE USER IF NOT EXISTS 'qareports'@'127.0.0.1' IDENTIFIED BY 'qareports';
GRANT ALL ON qareports.* TO 'qareports'@'localhost', 'qareports'@'127.0.0.1';
SQL
mariadb --socket="$sock" qareports <"$root/src/Schema.sql"
