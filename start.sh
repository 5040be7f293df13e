#!/usr/bin/env bash
# Builds the service and serves it at http://127.0.0.1:8080/CSSWebEcom.asmx:
# the SQL Server stand-in first, then mono-fastcgi-server4, then nginx. Ctrl-C stops them all.
set -e
cd "$(dirname "$0")"
dotnet build src -nologo -v q
dotnet build stubs -nologo -v q
mkdir -p data
[ -f data/CSS.db ] || sqlite3 data/CSS.db < src/schema.sql
trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT
trap 'exit 130' INT TERM
dotnet stubs/bin/Debug/net10.0/SqlServerStandIn.dll data &
until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do sleep 0.2; done
(cd src && NTLM_USER_FILE="$PWD/../stubs/ntlm-user" exec fastcgi-mono-server4 --applications=/:. --socket=tcp:127.0.0.1:9000) &
nginx -p "$PWD/" -c "$PWD/nginx.conf" &
echo "Serving http://127.0.0.1:8080/CSSWebEcom.asmx"
wait
