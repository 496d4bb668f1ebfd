#!/bin/bash
# Builds the site and starts PostgreSQL, the SQL Server stand-in, fastcgi-mono-server4 and nginx.
#   ./start.sh               runs in the foreground; Ctrl-C stops what it started
#   ./start.sh --background  returns once everything answers; ./stop.sh stops it
#   --fresh-db               drops and reloads the database first (the tests use it)
# Settings (environment): WEB_HOST, WEB_PORT, FCGI_PORT, SQLSERVER_PORT, PG_PORT, PG_DB.
set -e
cd "$(dirname "$0")"
ROOT=$(pwd)
RUN=$ROOT/.run
export WEB_HOST=${WEB_HOST:-127.0.0.1} WEB_PORT=${WEB_PORT:-8080} FCGI_PORT=${FCGI_PORT:-9000}
export SQLSERVER_PORT=${SQLSERVER_PORT:-14330} PG_PORT=${PG_PORT:-5432} PG_DB=${PG_DB:-inspect}
export SQLSERVER_PG="Host=127.0.0.1;Port=$PG_PORT;Database=$PG_DB;Username=inspect;Password=inspect"
BACKGROUND=0 FRESH=0
for a in "$@"; do
  case $a in --background) BACKGROUND=1 ;; --fresh-db) FRESH=1 ;; esac
done
mkdir -p "$RUN"

wait_port() { # port, name
  for _ in $(seq 1 120); do
    (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0
    sleep 0.5
  done
  echo "$2 did not start on port $1" >&2; return 1
}

dotnet build src/UIInspectWeb.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q -c Release -o "$RUN/sqlserver"

# PostgreSQL: Debian's cluster, with the role and database made when missing.
pg_ctlcluster 15 main status > /dev/null 2>&1 || pg_ctlcluster 15 main start
psql_admin() { su postgres -c "psql -p $PG_PORT -qtA -c \"$1\""; }
[ "$(psql_admin "SELECT 1 FROM pg_roles WHERE rolname='inspect'")" = 1 ] || \
  psql_admin "CREATE ROLE inspect LOGIN PASSWORD 'inspect'"
[ $FRESH = 1 ] && psql_admin "DROP DATABASE IF EXISTS $PG_DB"
if [ "$(psql_admin "SELECT 1 FROM pg_database WHERE datname='$PG_DB'")" != 1 ]; then
  psql_admin "CREATE DATABASE $PG_DB OWNER inspect"
  dotnet "$RUN/sqlserver/SqlServer.dll" --load src/App_Data/schema.sql src/App_Data/seed.sql
fi

dotnet "$RUN/sqlserver/SqlServer.dll" > "$RUN/sqlserver.log" 2>&1 &
echo $! > "$RUN/sqlserver.pid"
wait_port "$SQLSERVER_PORT" "SQL Server stand-in"

PATH="$ROOT/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 --applications=/:"$ROOT" \
  --socket=tcp:$WEB_HOST:$FCGI_PORT --logfile="$RUN/fastcgi.log" --loglevels=Standard > "$RUN/fastcgi.out" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
wait_port "$FCGI_PORT" "fastcgi-mono-server4"

sed -e "s#@RUN@#$RUN#g" -e "s#@WEB_HOST@#$WEB_HOST#g" -e "s#@WEB_PORT@#$WEB_PORT#g" \
  -e "s#@FCGI_PORT@#$FCGI_PORT#g" nginx.conf > "$RUN/nginx.conf"
nginx -c "$RUN/nginx.conf" -p "$RUN" -g "user $(id -un) $(id -gn);" > "$RUN/nginx.out" 2>&1 &
echo $! > "$RUN/nginx.pid.start"
wait_port "$WEB_PORT" "nginx"

echo "Started. Sign in at http://$WEB_HOST:$WEB_PORT/stubs/SignIn.aspx"
[ $BACKGROUND = 1 ] && exit 0
trap "'$ROOT/stop.sh'; exit 0" INT TERM
wait
