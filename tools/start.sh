#!/usr/bin/env bash
# Starts the ticket system on http://localhost:5080 (Development: Swagger UI at /swagger): MariaDB
# with the databases created from the schema where they are absent, Debian's chromium for the PDF
# reports, the stand-ins of stubs/standins on localhost:5090, then the API from its build folder.
set -euo pipefail
cd "$(dirname "$0")/.."
tools/mariadb.sh
tools/mail.sh
mariadb -e "USE ticketsystem" 2>/dev/null || tools/setup-db.sh
tools/chromium.sh
python3 stubs/standins/server.py 5090 &
trap 'kill $!' EXIT
dotnet build -v q -nologo 007_TicketsystemAPI/src/TicketsystemAPI.csproj
cd 007_TicketsystemAPI/src/bin/Debug/net10.0 && mkdir -p Anhaenge
ASPNETCORE_ENVIRONMENT=Development dotnet TicketsystemAPI.dll
