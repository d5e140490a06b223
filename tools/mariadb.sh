#!/usr/bin/env bash
# Installs MariaDB from Debian's packages where it is missing, sets lower_case_table_names=1 (the
# code names tables in several casings) and starts the server on localhost if it is not running.
set -euo pipefail
if ! command -v mariadbd >/dev/null && [ ! -x /usr/sbin/mariadbd ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
conf=/etc/mysql/mariadb.conf.d/99-ticketsystem.cnf
[ -f "$conf" ] || printf '[mysqld]\nlower_case_table_names=1\nbind-address=127.0.0.1\n' > "$conf"
if ! mariadb-admin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (setsid mysqld_safe >/dev/null 2>&1 &)
  for _ in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb-admin ping >/dev/null
