#!/bin/bash
# Stand-in for SQL Server: starts a private PostgreSQL cluster and the TDS listener (VATGenerator's SQL Server).
# Usage: start.sh [tds port, default 14330] [sa password, default secret]
set -e
PORT=${1:-14330}
PASS=${2:-secret}
HERE=$(cd "$(dirname "$0")" && pwd)
DIR=${VATGEN_SQL_DIR:-/tmp/vatgen-sql}
PGPORT=${VATGEN_PG_PORT:-54330}
PGBIN=/usr/local/bin
PGDB=sqlserver
asuser() { runuser -u postgres -- env PGOPTIONS="-c client_min_messages=warning" "$@"; }

if [ -f "$DIR/listener.pid" ] && kill -0 "$(cat "$DIR/listener.pid")" 2>/dev/null; then
  exit 0
fi
mkdir -p "$DIR/sock"
chown postgres "$DIR" "$DIR/sock"
if [ ! -f "$DIR/data/PG_VERSION" ]; then
  asuser "$PGBIN/initdb" -D "$DIR/data" -U postgres --auth=trust -E UTF8 >"$DIR/initdb.log"
fi
if ! asuser "$PGBIN/pg_ctl" -D "$DIR/data" status >/dev/null 2>&1; then
  asuser "$PGBIN/pg_ctl" -D "$DIR/data" -l "$DIR/postgres.log" -w \
    -o "-p $PGPORT -k $DIR/sock -c listen_addresses=''" start >/dev/null
fi
PSQL="psql -h $DIR/sock -p $PGPORT -U postgres -v ON_ERROR_STOP=1 -q"
if [ ! -f "$DIR/loaded" ]; then
  asuser $PSQL -d postgres -c "DROP DATABASE IF EXISTS $PGDB" -c "CREATE DATABASE $PGDB"
  asuser $PSQL -d $PGDB <"$HERE/bootstrap.sql"
  for f in "$HERE"/seed.sql "$HERE"/seed-*.sql; do
    if [ -f "$f" ]; then asuser $PSQL -d $PGDB <"$f"; fi
  done
  touch "$DIR/loaded"
fi

EXE="$HERE/bin/Release/net10.0/SqlServer.dll"
if [ ! -f "$EXE" ]; then
  (cd "$HERE" && dotnet build -c Release -nologo -v q >"$DIR/build.log")
fi
CONN="Host=$DIR/sock;Port=$PGPORT;Username=postgres;Database=$PGDB"
nohup dotnet "$EXE" "$PORT" "$PASS" "$CONN" >"$DIR/listener.log" 2>&1 &
echo $! >"$DIR/listener.pid"
i=0
until (echo >/dev/tcp/127.0.0.1/"$PORT") 2>/dev/null; do
  i=$((i + 1))
  if [ $i -gt 100 ] || ! kill -0 "$(cat "$DIR/listener.pid")" 2>/dev/null; then
    echo "listener did not start, see $DIR/listener.log" >&2
    exit 1
  fi
  sleep 0.2
done
