#!/usr/bin/env bash
# Creates (if absent) the ticket system's and the manager database on the local MariaDB, loads the
# schema scripts and grants them to the program's user. Usage: tools/setup-db.sh [suffix]
# The suffix makes a second pair of databases, e.g. "_test" for the tests.
set -euo pipefail
cd "$(dirname "$0")/.."
sql=007_TicketsystemAPI/src/Assets/sql
suffix="${1:-}"
load() { # database, script
  mariadb -e "CREATE DATABASE IF NOT EXISTS $1 CHARACTER SET utf8mb4"
  mariadb "$1" < "$2"
}
load "ticketsystem$suffix" "$sql/ticketsystem.sql"
load "manager$suffix" "$sql/manager.sql"
mariadb -e "CREATE USER IF NOT EXISTS 'ticketsystem'@'localhost' IDENTIFIED BY 'ticketsystem';
GRANT ALL PRIVILEGES ON \`ticketsystem$suffix\`.* TO 'ticketsystem'@'localhost';
GRANT ALL PRIVILEGES ON \`manager$suffix\`.* TO 'ticketsystem'@'localhost';"
