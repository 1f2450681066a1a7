#!/usr/bin/env bash
# Builds, starts, stops and tests the module on this machine, all on 127.0.0.1: the SQL Server
# stand-in (stubs/TdsServer), Mono's FastCGI server with the site in src/, and nginx before it.
# Usage: ./run.sh build | start | stop | test
# Settings: HTTP_PORT (8080), FCGI_PORT (9000), TDS_PORT (14330, as in src/Web.config), DB_FILE.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run="$here/.run"
http_port=${HTTP_PORT:-8080}
fcgi_port=${FCGI_PORT:-9000}
tds_port=${TDS_PORT:-14330}
db=${DB_FILE:-$run/basicdata.db}

build() {
  dotnet build "$here/src/UIBasicDataWeb.vbproj" -nologo -v q
  dotnet build "$here/stubs/TdsServer/TdsServer.vbproj" -nologo -v q
}

stop() {
  [ -f "$run/nginx.conf" ] && nginx -c "$run/nginx.conf" -s stop 2>/dev/null || true
  for name in fastcgi tds; do
    [ -f "$run/$name.pid" ] && kill "$(cat "$run/$name.pid")" 2>/dev/null || true
    rm -f "$run/$name.pid"
  done
  sleep 1
}

start() {
  mkdir -p "$run/tmp"
  nohup dotnet "$here/stubs/TdsServer/bin/Debug/net10.0/TdsServer.dll" --port "$tds_port" --db "$db" \
    --schema "$here/src/App_Data/schema.sql" > "$run/tds.log" 2>&1 &
  echo $! > "$run/tds.pid"
  # Mono compiles the vb markup with stubs/vbnc, and keeps its compile cache in its own TMPDIR.
  PATH="$here/stubs:$PATH" TMPDIR="$run/tmp" MONO_IOMAP=all nohup fastcgi-mono-server4 \
    /applications=/:"$here/src" /socket=tcp:127.0.0.1:"$fcgi_port" > "$run/fastcgi.log" 2>&1 &
  echo $! > "$run/fastcgi.pid"
  cat > "$run/nginx.conf" <<CONF
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/tmp/body;
  fastcgi_temp_path $run/tmp/fastcgi;
  fastcgi_max_temp_file_size 0;
  fastcgi_buffers 64 16k;
  server {
    listen 127.0.0.1:$http_port;
    root $here/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_index FrmDepCode.aspx;
      fastcgi_pass 127.0.0.1:$fcgi_port;
    }
  }
}
CONF
  nginx -c "$run/nginx.conf"
  for i in $(seq 1 120); do
    curl -sf -o /dev/null "http://127.0.0.1:$http_port/FrmDepCode.aspx" && break
    sleep 1
  done
  echo "serving http://127.0.0.1:$http_port/FrmDepCode.aspx"
}

case "${1:-}" in
  build) build ;;
  start) stop; build; start ;;
  stop) stop ;;
  test)
    stop
    db="$run/test.db"
    rm -f "$db"
    build
    start
    rc=0
    DB_FILE="$db" BASE_URL="http://127.0.0.1:$http_port/" dotnet test "$here/tests/UIBasicDataWeb.Tests" -nologo || rc=$?
    stop
    exit $rc ;;
  *) echo "usage: $0 build | start | stop | test"; exit 2 ;;
esac
