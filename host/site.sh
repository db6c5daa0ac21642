#!/usr/bin/env bash
# Builds, starts and stops the site with its stand-ins: PostgreSQL (own data folder), the SQL Server
# stand-in (stubs/SqlServer), fastcgi-mono-server4 and nginx, all on 127.0.0.1.
#   site.sh build | start (foreground, Ctrl-C stops) | up (background) | down | test
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=${SYNEFEN_RUN:-/tmp/synefen-run}
WEBPORT=${SYNEFEN_WEBPORT:-8080}
FCGIPORT=${SYNEFEN_FCGIPORT:-9000}
SQLPORT=14330
PGPORT=54329
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
export MONO_IOMAP=all
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }

build() {
  if [ -f "$ROOT/stubs/SqlServer/SqlServer.vbproj" ]; then dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -nologo -v q; fi
  dotnet build "$ROOT/src/UISyneFenWeb.vbproj" -nologo -v q
  dotnet build "$ROOT/tests/UISyneFenWeb.Tests/UISyneFenWeb.Tests.vbproj" -nologo -v q
}

# PostgreSQL in its own data folder, the schema loaded through the SQL Server stand-in, then the stand-in.
updb() {
  mkdir -p "$RUN/pg"
  [ "$(id -u)" = 0 ] && chown postgres "$RUN/pg"
  if [ ! -f "$RUN/pg/data/PG_VERSION" ]; then
    as_pg "$PGBIN/initdb" -D "$RUN/pg/data" -U postgres --auth=trust -E UTF8 --locale=C.UTF-8 >/dev/null
  fi
  as_pg "$PGBIN/pg_ctl" -D "$RUN/pg/data" -w -l "$RUN/pg/log" \
    -o "-p $PGPORT -k $RUN/pg -c listen_addresses=127.0.0.1" start >/dev/null
  local pgconn="Host=127.0.0.1;Port=$PGPORT;Username=postgres;Database=synefen"
  dotnet "$ROOT/stubs/SqlServer/bin/SqlServer.dll" --pg "$pgconn" --load "$ROOT/db/schema.sql"
  nohup dotnet "$ROOT/stubs/SqlServer/bin/SqlServer.dll" --port $SQLPORT --pg "$pgconn" \
    >"$RUN/sqlserver.log" 2>&1 & echo $! >"$RUN/sqlserver.pid"
}

up() {
  mkdir -p "$RUN"
  if [ -f "$ROOT/stubs/SqlServer/SqlServer.vbproj" ]; then updb; fi
  nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGIPORT \
    >"$RUN/fastcgi.log" 2>&1 & echo $! >"$RUN/fastcgi.pid"
  sed -e "s#@RUN@#$RUN#g" -e "s#@SRC@#$ROOT/src#g" -e "s#@WEBPORT@#$WEBPORT#g" -e "s#@FCGIPORT@#$FCGIPORT#g" \
    "$ROOT/host/nginx.conf" >"$RUN/nginx.conf"
  nginx -c "$RUN/nginx.conf" -p "$RUN"
  for _ in $(seq 1 120); do
    curl -sf -o /dev/null -m 30 "http://127.0.0.1:$WEBPORT/Default.aspx" && break
    sleep 1
  done
  echo "Site: http://127.0.0.1:$WEBPORT/Default.aspx"
}

down() {
  [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -p "$RUN" -s stop 2>/dev/null || true
  for p in fastcgi sqlserver; do
    [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true
    rm -f "$RUN/$p.pid"
  done
  as_pg "$PGBIN/pg_ctl" -D "$RUN/pg/data" -m fast stop >/dev/null 2>&1 || true
}

runtests() {
  local runner
  runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
  local rc=0
  SYNEFEN_SITE="http://127.0.0.1:$WEBPORT" mono "$runner" \
    "$ROOT/tests/UISyneFenWeb.Tests/bin/UISyneFenWeb.Tests.dll" -xml "$RUN/results.xml" || rc=$?
  local a
  a=$(grep -o '<assembly [^>]*>' "$RUN/results.xml" | head -n 1)
  echo "$(sed 's/.* passed="\([0-9]*\)".*/\1/' <<<"$a") passed, $(sed 's/.* failed="\([0-9]*\)".*/\1/' <<<"$a") failed, $(sed 's/.* skipped="\([0-9]*\)".*/\1/' <<<"$a") skipped"
  return $rc
}

case "${1:-start}" in
  build) build ;;
  up) up ;;
  down) down ;;
  start) build; down; up; trap down EXIT INT TERM; echo "Ctrl-C stops it."; while sleep 3600; do :; done ;;
  test) build; down; up; trap down EXIT; runtests ;;
  *) echo "usage: $0 build|start|up|down|test" >&2; exit 2 ;;
esac
