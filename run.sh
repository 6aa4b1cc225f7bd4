#!/bin/bash
# Installs, builds and serves compra.asmx on http://127.0.0.1:8080 until stopped;
# "bash run.sh test" runs the tests against it instead, stops what it started and exits with their result.
set -e
cd "$(dirname "$0")"
ROOT=$PWD
PKGS="curl postgresql unixodbc odbc-postgresql mono-fastcgi-server4 nginx-light"
if ! dpkg -s $PKGS >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends $PKGS
fi
PG="pg_ctlcluster $(ls /etc/postgresql | sort -n | tail -1) main"
$PG status >/dev/null || { $PG start; STOPPG="$PG stop"; }
psql_() { runuser -u postgres -- psql -qAt -v ON_ERROR_STOP=1 "$@"; }
[ "$(psql_ -c "SELECT 1 FROM pg_roles WHERE rolname = 'score'")" = 1 ] ||
  psql_ -c "CREATE ROLE score LOGIN PASSWORD '<password>'"
for DB in scoini:scoini teatro1:teatro; do
  [ "$(psql_ -c "SELECT 1 FROM pg_database WHERE datname = '${DB%:*}'")" = 1 ] && continue
  psql_ -c "CREATE DATABASE ${DB%:*}"
  psql_ -d "${DB%:*}" < "db/${DB#*:}.sql"
done
dotnet build src -nologo -v q
export ODBCINI=$ROOT/conf/odbc.ini
(cd src && exec fastcgi-mono-server4 /applications=/:. /socket=tcp:127.0.0.1:9000) &
FCGI=$!
NGINX="nginx -c $ROOT/conf/nginx.conf -p $ROOT/ -e stderr"
$NGINX
trap 'kill $FCGI; $NGINX -s stop; $STOPPG' EXIT
for i in $(seq 60); do curl -sf -o /dev/null "http://127.0.0.1:8080/compra.asmx?WSDL" && break; sleep 1; done
if [ "$1" = test ]; then
  psql_ -d teatro1 < tests/elite.sql
  dotnet test tests -nologo
else
  echo "Serving http://127.0.0.1:8080/compra.asmx"
  wait $FCGI
fi
