#!/usr/bin/env bash
# Builds the site and serves it on 127.0.0.1: the SQL Server stand-in on a fresh database loaded
# with the schema (and any further T-SQL files given), fastcgi-mono-server4 and nginx.
#   bash run.sh start [data.sql ...]   build, start, and print the pages' addresses
#   bash run.sh stop                   stop what start started
#   bash run.sh test                   build, start on the tests' data, run the tests, stop
set -eu
cd "$(dirname "$0")"
top=$PWD run=$PWD/.run
web_port=8080 sql_port=14330 fcgi_port=9000

build() {
  dotnet build src/UISyneFenWeb.vbproj -nologo -v q
  dotnet build stubs/SqlServerStandIn/SqlServerStandIn.vbproj -nologo -v q
  cp stubs/SignIn.aspx src/SignIn.aspx
}

stop() {
  [ -f "$run/nginx.pid" ] && nginx -p "$run" -c "$run/nginx.conf" -e "$run/nginx-error.log" -s quit 2>/dev/null || true
  for pid in "$run"/sql.pid "$run"/fastcgi.pid; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null; rm -f "$pid"; done
  return 0
}

start() {
  stop
  rm -rf "$run" && mkdir -p "$run/tmp"
  dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll $sql_port "$run/SyneFen.db" src/App_Data/schema.sql "$@" > "$run/sql.log" 2>&1 &
  echo $! > "$run/sql.pid"
  PATH="$top/stubs:$PATH" TMPDIR="$run/tmp" fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:$fcgi_port > "$run/fastcgi.log" 2>&1 &
  echo $! > "$run/fastcgi.pid"
  cat > "$run/nginx.conf" <<EOF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/tmp; fastcgi_temp_path $run/tmp; proxy_temp_path $run/tmp; uwsgi_temp_path $run/tmp; scgi_temp_path $run/tmp;
  server {
    listen 127.0.0.1:$web_port;
    root $top/src;
    charset utf-8;
    location / {
      fastcgi_pass 127.0.0.1:$fcgi_port;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
EOF
  nginx -p "$run" -c "$run/nginx.conf" -e "$run/nginx-error.log"
  # The first request to each page compiles it, so the pages are asked for once here.
  for page in SignIn.aspx FrmListRptDtl.aspx FrmMisApplyRepo.aspx; do
    for _ in $(seq 60); do curl -sf -o /dev/null "http://127.0.0.1:$web_port/$page" && break; sleep 1; done
  done
  echo "Sign-in stand-in: http://127.0.0.1:$web_port/SignIn.aspx"
  echo "FrmListRptDtl:    http://127.0.0.1:$web_port/FrmListRptDtl.aspx?MenuID=1801"
  echo "FrmMisApplyRepo:  http://127.0.0.1:$web_port/FrmMisApplyRepo.aspx?MenuID=1802"
}

case "${1:-}" in
  start) shift; build; start "$@" ;;
  stop) stop ;;
  test)
    build
    trap stop EXIT
    start tests/TestData.sql
    dotnet test tests/UISyneFenWeb.Tests.vbproj -nologo | tee "$run/test.log"
    status=${PIPESTATUS[0]}
    sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\).*/\2 passed, \1 failed/p' "$run/test.log"
    exit "$status" ;;
  *) echo "usage: bash run.sh start [data.sql ...] | stop | test"; exit 2 ;;
esac
