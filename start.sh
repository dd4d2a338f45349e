#!/usr/bin/env bash
# Builds the page, starts PostgreSQL with the schema, mono-fastcgi-server4 and nginx on 127.0.0.1,
# and waits until http://127.0.0.1:8080/MRD/MRDBarcodePrint.aspx answers.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/App.vbproj
pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
psql_admin() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -tAc "$1"; }
[ -n "$(psql_admin "SELECT 1 FROM pg_roles WHERE rolname = 'mrd'")" ] || psql_admin "CREATE ROLE mrd LOGIN PASSWORD 'mrd'"
[ -n "$(psql_admin "SELECT 1 FROM pg_database WHERE datname = 'mrd'")" ] || psql_admin "CREATE DATABASE mrd OWNER mrd"
PGPASSWORD=mrd psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U mrd -d mrd -f src/App_Data/schema.sql
mkdir -p obj
[ -f obj/fastcgi.pid ] && kill "$(cat obj/fastcgi.pid)" 2>/dev/null && sleep 1
[ -f obj/nginx.pid ] && nginx -p "$PWD/" -c host/nginx.conf -s stop 2>/dev/null && sleep 1
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >obj/fastcgi.log 2>&1 &
echo $! >obj/fastcgi.pid
nginx -p "$PWD/" -c host/nginx.conf
for _ in $(seq 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/MRD/MRDBarcodePrint.aspx && exit 0
  sleep 1
done
echo "the page does not answer; see obj/fastcgi.log" >&2
exit 1
