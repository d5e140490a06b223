#!/usr/bin/env bash
# Builds every part and runs every test against a fresh test database on the local MariaDB.
set -uo pipefail
cd "$(dirname "$0")/.."
tools/mariadb.sh || exit 1
tools/mail.sh || exit 1
tools/chromium.sh || exit 1
mariadb -e "DROP DATABASE IF EXISTS ticketsystem_test; DROP DATABASE IF EXISTS manager_test"
tools/setup-db.sh _test || exit 1
log=$(mktemp)
# -m:1 runs the test assemblies one after another: they share the test database.
dotnet test TicketSystem.slnx -m:1 2>&1 | tee "$log"
status=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
echo "tests: $passed passed, $failed failed"
exit "$status"
