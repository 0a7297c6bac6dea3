#!/usr/bin/env bash
# Builds PledgeAndCollection and starts it: PostgreSQL (created and seeded from db/ on first start),
# fastcgi-mono-server4 and nginx on http://127.0.0.1:8080/.
#   bash run.sh start   build, start, and keep running until Ctrl+C
#   bash run.sh test    build, start, run the tests, stop
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
DATA=/var/tmp/pledgeandcollection   # database, logs (web.config LogPath) and host files, outside the tree
PG=/usr/lib/postgresql/15/bin
PGPORT=5433          # as in src/web.config
FCGIPORT=9009
export MONO_IOMAP=all DOTNET_CLI_HOME=$DATA DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1

stop() {
  [ -f "$DATA/nginx.pid" ] && kill "$(cat "$DATA/nginx.pid")" 2>/dev/null || true
  pkill -f "socket=tcp:127.0.0.1:$FCGIPORT" 2>/dev/null || true
  runuser -u postgres -- "$PG/pg_ctl" -D "$DATA/pg" -m fast stop >/dev/null 2>&1 || true
}

start() {
  mkdir -p "$DATA/logs" "$DATA/nginx"
  if [ ! -f "$DATA/pg/PG_VERSION" ]; then
    mkdir -p "$DATA/pg" && chown postgres "$DATA/pg"
    runuser -u postgres -- "$PG/initdb" -D "$DATA/pg" -A trust -U postgres >/dev/null
  fi
  runuser -u postgres -- "$PG/pg_ctl" -D "$DATA/pg" -w -l "$DATA/pg/postgres.log" \
    -o "-p $PGPORT -k /tmp -c listen_addresses=127.0.0.1 -c datestyle=iso,mdy" start >/dev/null
  SUM=$(cat db/schema.sql db/seed.sql | md5sum)   # a changed schema or seed makes the database anew
  if [ "$(cat "$DATA/db.sum" 2>/dev/null)" != "$SUM" ]; then
    psql -q -h 127.0.0.1 -p $PGPORT -U postgres -c "DROP DATABASE IF EXISTS pledgeandcollection WITH (FORCE)" -c "CREATE DATABASE pledgeandcollection"
    psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $PGPORT -U postgres -d pledgeandcollection -f db/schema.sql -f db/seed.sql
    echo "$SUM" >"$DATA/db.sum"
  fi
  PATH="$ROOT/stubs:$PATH" nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGIPORT \
    >"$DATA/fastcgi.log" 2>&1 &
  sed -e "s|@DATA@|$DATA|g" -e "s|@ROOT@|$ROOT|g" -e "s|@FCGIPORT@|$FCGIPORT|g" nginx.conf >"$DATA/nginx.conf"
  nginx -c "$DATA/nginx.conf"
  for i in $(seq 1 120); do   # the first request compiles the site
    curl -fs -o /dev/null http://127.0.0.1:8080/PledgeEntry.aspx && return 0
    sleep 1
  done
  echo "site did not start; see $DATA/fastcgi.log" >&2; return 1
}

dotnet build tests/PledgeAndCollection.Tests.vbproj -nologo -v q
stop
trap stop EXIT
start
case "${1:-start}" in
  test) dotnet test tests/PledgeAndCollection.Tests.vbproj --no-build -nologo ;;
  *) echo "PledgeAndCollection runs on http://127.0.0.1:8080/ (Ctrl+C stops it)"; sleep infinity ;;
esac
