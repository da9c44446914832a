#!/usr/bin/env bash
# Builds, starts, stops and tests the voucher page on this machine:
#   ./run.sh start   PostgreSQL (loaded afresh), the SQL Server stand-in, fastcgi-mono-server4 and nginx; prints the page's address
#   ./run.sh stop    ends what start started, PostgreSQL too
#   ./run.sh test    start, the tests, stop
# Settings: WEB_PORT (8080), FASTCGI_PORT (9000); the stand-in's port is 1433, as src/Web.config names it.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD RUN=$PWD/.run
WEB_PORT=${WEB_PORT:-8080} FASTCGI_PORT=${FASTCGI_PORT:-9000}
export SQLSERVER_PORT=1433 SQLSERVER_PG="Host=127.0.0.1;Username=voucher;Password=voucher;Database=voucher"
PAGE="http://127.0.0.1:$WEB_PORT/FrmGBA2Voucher.aspx"

install() {
  local missing=""
  for p in mono-complete mono-fastcgi-server4 nginx-light postgresql curl; do
    dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
  done
  if [ -n "$missing" ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
  fi
}

build() {
  dotnet build -nologo -v q src/UIVoucherWeb.vbproj
  dotnet build -nologo -v q stubs/SqlServer/SqlServer.vbproj
}

database() {
  pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
  runuser -u postgres -- psql -qtc "SELECT 1 FROM pg_roles WHERE rolname='voucher'" | grep -q 1 ||
    runuser -u postgres -- psql -qc "CREATE ROLE voucher LOGIN PASSWORD 'voucher'"
  runuser -u postgres -- psql -qc "DROP DATABASE IF EXISTS voucher" -c "CREATE DATABASE voucher OWNER voucher ENCODING 'UTF8' LC_COLLATE 'C' LC_CTYPE 'C' TEMPLATE template0"
  PGPASSWORD=voucher psql -h 127.0.0.1 -U voucher -d voucher -q -v ON_ERROR_STOP=1 -f src/App_Data/schema.sql -f stubs/sample.sql
}

wait_for() { # $1 = what, $2... = command that succeeds once it is up
  local what=$1; shift
  for _ in $(seq 1 120); do "$@" >/dev/null 2>&1 && return 0; sleep 1; done
  echo "$what did not start; see $RUN" >&2; return 1
}

start() {
  stop >/dev/null 2>&1 || true
  install; build; database
  mkdir -p "$RUN"
  nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll > "$RUN/sqlserver.log" 2>&1 & echo $! > "$RUN/sqlserver.pid"
  wait_for "The SQL Server stand-in" bash -c "echo > /dev/tcp/127.0.0.1/$SQLSERVER_PORT"
  nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" > "$RUN/fastcgi.log" 2>&1 & echo $! > "$RUN/fastcgi.pid"
  cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_buffer_size 4m;
  server {
    listen 127.0.0.1:$WEB_PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
    }
  }
}
CONF
  nginx -c "$RUN/nginx.conf"
  wait_for "The page" curl -sf "$PAGE?AcmYear=115"
  echo "The page is at $PAGE?AcmYear=115"
}

stop() {
  [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop
  for p in fastcgi sqlserver; do
    [ -f "$RUN/$p.pid" ] && { kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true; rm -f "$RUN/$p.pid"; }
  done
  pkill -f "fastcgi-mono-server4.exe /applications=/:$ROOT/src" 2>/dev/null || true
  pg_ctlcluster 15 main stop 2>/dev/null || true
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  test) start; rc=0; dotnet test tests/UIVoucherWeb.Tests || rc=$?; stop; exit $rc ;;
  *) echo "usage: $0 start|stop|test" >&2; exit 2 ;;
esac
