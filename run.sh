#!/usr/bin/env bash
# Builds and runs the Reports module: fastcgi-mono-server4 behind nginx on 127.0.0.1, serving src/.
#   ./run.sh start   build, start everything, print the address
#   ./run.sh stop    stop what start started
#   ./run.sh test    start, run the tests, stop
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=${REPORTS_RUN:-/tmp/reports-run}
HTTP_PORT=${REPORTS_HTTP_PORT:-8080}
FCGI_PORT=${REPORTS_FCGI_PORT:-9000}
export MONO_IOMAP=all

stop() {
  for p in "$RUN"/*.pid; do
    [ -f "$p" ] || continue
    kill "$(cat "$p")" 2>/dev/null || true
    rm -f "$p"
  done
}

start() {
  stop
  mkdir -p "$RUN"
  dotnet build "$ROOT/Reports.slnx" -nologo -v q -clp:ErrorsOnly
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
  for _ in $(seq 1 60); do
    curl -s -o /dev/null "http://127.0.0.1:$HTTP_PORT/Login.aspx" && break
    sleep 1
  done
  echo "Reports is at http://127.0.0.1:$HTTP_PORT/ (sign in at /Login.aspx)"
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  test) start; trap stop EXIT; dotnet test "$ROOT/tests/Reports.Tests.vbproj" -nologo ;;
  *) echo "usage: $0 start|stop|test" >&2; exit 2 ;;
esac
