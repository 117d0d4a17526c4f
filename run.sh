#!/usr/bin/env bash
# Builds and runs the Reports module: a PostgreSQL cluster, the SQL Server stand-in over it with
# db/schema.sql loaded, and fastcgi-mono-server4 behind nginx on 127.0.0.1, serving src/.
#   ./run.sh start   build, start everything, print the address
#   ./run.sh stop    stop what start started
#   ./run.sh test    start, run the tests, stop
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=${REPORTS_RUN:-/tmp/reports-run}
HTTP_PORT=${REPORTS_HTTP_PORT:-8080}
FCGI_PORT=${REPORTS_FCGI_PORT:-9000}
PG_PORT=${REPORTS_PG_PORT:-54329}
SQL_PORT=${REPORTS_SQL_PORT:-14330}
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | tail -1)
PG="Host=127.0.0.1;Port=$PG_PORT;Username=postgres;Database=reports"
export MONO_IOMAP=all

stop() {
  for p in "$RUN"/*.pid; do
    [ -f "$p" ] || continue
    kill "$(cat "$p")" 2>/dev/null || true
    rm -f "$p"
  done
  [ -f "$RUN/pg/postmaster.pid" ] && as_postgres "$PGBIN/pg_ctl" -D "$RUN/pg" -m fast -w stop > /dev/null || true
}

# PostgreSQL refuses to run as root.
as_postgres() {
  if [ "$(id -u)" = 0 ]; then su postgres -s /bin/sh -c "$(printf '%q ' "$@")"; else "$@"; fi
}

wait_port() {
  for _ in $(seq 1 60); do
    (exec 3<>"/dev/tcp/127.0.0.1/$1") 2> /dev/null && return 0
    sleep 1
  done
  echo "nothing listens on 127.0.0.1:$1" >&2
  return 1
}

start() {
  stop
  mkdir -p "$RUN"
  chmod 755 "$RUN"
  dotnet build "$ROOT/Reports.slnx" -nologo -v q -clp:ErrorsOnly\;NoSummary
  rm -rf "$RUN/pg"
  mkdir -p "$RUN/pg"
  [ "$(id -u)" = 0 ] && chown postgres "$RUN/pg"
  as_postgres "$PGBIN/initdb" -D "$RUN/pg" -A trust -U postgres -E UTF8 > "$RUN/initdb.log"
  as_postgres "$PGBIN/pg_ctl" -D "$RUN/pg" -l "$RUN/pg/server.log" -w \
    -o "-p $PG_PORT -k $RUN/pg -c listen_addresses=127.0.0.1" start > /dev/null
  "$PGBIN/psql" -q -h 127.0.0.1 -p "$PG_PORT" -U postgres -c "CREATE DATABASE reports" postgres
  dotnet "$ROOT/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" "$SQL_PORT" "$PG" > "$RUN/sqlserver.log" 2>&1 &
  echo $! > "$RUN/sqlserver.pid"
  wait_port "$SQL_PORT"
  dotnet "$ROOT/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" --load "$ROOT/db/schema.sql" "$PG"
  mkdir -p "$ROOT/src/TempReport"
  fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:$FCGI_PORT \
    /logfile="$RUN/fastcgi.log" /printlog=false > "$RUN/fastcgi.out" 2>&1 &
  echo $! > "$RUN/fastcgi.pid"
  cat > "$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log $RUN/nginx-access.log;
  client_body_temp_path $RUN/body;
  fastcgi_temp_path $RUN/fastcgi;
  server {
    listen 127.0.0.1:$HTTP_PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
  nginx -c "$RUN/nginx.conf"
  wait_port "$FCGI_PORT"
  echo "Reports is at http://127.0.0.1:$HTTP_PORT/ (sign in at /Login.aspx)"
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  test) start; trap stop EXIT; dotnet test "$ROOT/tests/Reports.Tests.vbproj" -nologo ;;
  *) echo "usage: $0 start|stop|test" >&2; exit 2 ;;
esac
