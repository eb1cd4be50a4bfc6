#!/usr/bin/env bash
# Builds everything and starts the program on this machine: PostgreSQL and the SQL Server
# stand-in (scripts/db.sh, schema loaded when the database is empty), then fastcgi-mono-server4
# behind nginx (scripts/web.sh). Prints the URL.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build alrotix.sln -nologo -v q
bash 001_alrotix/copy-lib.sh >/dev/null
bash scripts/db.sh start
bash scripts/web.sh start
echo "alrotix: http://127.0.0.1:8080/login.aspx"
