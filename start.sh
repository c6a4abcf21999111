#!/usr/bin/env bash
# Builds the services if needed, makes the data folder with BDAcceso.mdb, and the database and
# CONTABLE\001-<year>\ArchPolizas folder of company 001 for this year, where they are missing; then
# serves both .asmx files on http://127.0.0.1:8080/ until stopped (Ctrl+C).
set -euo pipefail
cd "$(dirname "$0")"
datos=/var/lib/fenlenia                  # the folder that src/web.config's settings name
[ -f src/bin/FenleNia.dll ] || dotnet build src/FenleNia.vbproj
anio=$(date +%Y)
mkdir -p "$datos/CONTABLE/001-$anio/ArchPolizas" /tmp/fenlenia-nginx
[ -f "$datos/BDAcceso.mdb" ] || sqlite3 "$datos/BDAcceso.mdb" < src/App_Data/BDAcceso.sql
[ -f "$datos/CON001$anio.db" ] || sqlite3 "$datos/CON001$anio.db" < src/App_Data/Empresa.sql
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 &
trap 'kill $! 2>/dev/null' EXIT
nginx -p "$PWD/src/" -c "$PWD/nginx.conf" -g 'daemon off;'
