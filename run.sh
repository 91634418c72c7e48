#!/usr/bin/env bash
# Builds, starts, stops and tests the report site.
#   ./run.sh start   PostgreSQL, the SQL Server stand-in with the schema, the site on http://127.0.0.1:8080/
#   ./run.sh stop    stops what start started
#   ./run.sh test    builds everything, starts it with the tests' seed data, runs the tests, stops
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
RUN=$ROOT/.run
SITE=$RUN/site
STANDIN_PORT=14330   # the port in src/Web.config's connection string
SITE_PORT=8080
FCGI_PORT=9009
PG="Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres;Database=telrelio"

build() {
  dotnet build -nologo -v q src/UITelreLioWeb.vbproj
  dotnet build -nologo -v q stubs/SignIn/SignIn.vbproj
  dotnet build -nologo -v q stubs/SqlServerStandIn/SqlServerStandIn.vbproj
}

wait_port() {
  for _ in $(seq 1 60); do
    (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0
    sleep 1
  done
  echo "port $1 did not open" >&2; return 1
}

start() {
  stop
  mkdir -p "$RUN"
  pg_ctlcluster 15 main start 2>/dev/null || true
  wait_port 5432
  runuser -u postgres -- psql -qc "ALTER USER postgres PASSWORD 'postgres'"
  runuser -u postgres -- dropdb --if-exists telrelio 2>/dev/null
  runuser -u postgres -- createdb -E UTF8 -T template0 --locale=C.UTF-8 telrelio
  nohup dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll $STANDIN_PORT "$PG" src/SqlFiles/Schema.sql "$@" > "$RUN/standin.log" 2>&1 &
  echo $! > "$RUN/standin.pid"
  rm -rf "$SITE"; mkdir -p "$SITE/bin"
  cp -r src/FrmReport41.aspx src/Web.config src/SqlFiles stubs/SignIn/Login.aspx "$SITE/"
  cp src/bin/*.dll stubs/SignIn/bin/Debug/net48/SignIn.dll "$SITE/bin/"
  nohup fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN/fastcgi.log" 2>&1 &
  echo $! > "$RUN/fastcgi.pid"
  cat > "$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/nginx-body;
  fastcgi_temp_path $RUN/nginx-fastcgi;
  server {
    listen 127.0.0.1:$SITE_PORT;
    location / {
      root $SITE;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
  nginx -c "$RUN/nginx.conf"
  wait_port $STANDIN_PORT
  wait_port $FCGI_PORT
  wait_port $SITE_PORT
  echo "open http://127.0.0.1:$SITE_PORT/Login.aspx"
}

stop() {
  [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
  for name in fastcgi standin; do
    [ -f "$RUN/$name.pid" ] && kill "$(cat "$RUN/$name.pid")" 2>/dev/null || true
    rm -f "$RUN/$name.pid"
  done
  pkill -f "fastcgi-mono-server4.exe /applications=/:$SITE" 2>/dev/null || true
  sleep 1
}

case "${1:-}" in
  build) build ;;
  start) shift; build; start "$@" ;;
  stop) stop ;;
  test)
    build
    dotnet build -nologo -v q tests/UITelreLioWeb.Tests/UITelreLioWeb.Tests.vbproj
    start tests/UITelreLioWeb.Tests/Seed.sql
    trap stop EXIT
    runner="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
    status=0
    mono "$runner" tests/UITelreLioWeb.Tests/bin/Debug/net48/UITelreLioWeb.Tests.dll | tee "$RUN/test.log" || status=$?
    # The runner's summary as the plain closing line: N passed, N failed.
    sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$RUN/test.log" \
      | awk '{ print ($1 - $2 - $3 - $4) " passed, " ($2 + $3) " failed" }'
    exit $status
    ;;
  *) echo "usage: $0 start|stop|test|build" >&2; exit 2 ;;
esac
