#!/bin/bash
# Stand-in for SQL Server: stops the TDS listener and the private PostgreSQL cluster that start.sh started.
DIR=${VATGEN_SQL_DIR:-/tmp/vatgen-sql}
if [ -f "$DIR/listener.pid" ]; then
  kill "$(cat "$DIR/listener.pid")" 2>/dev/null
  rm -f "$DIR/listener.pid"
fi
if [ -f "$DIR/data/PG_VERSION" ]; then
  runuser -u postgres -- /usr/local/bin/pg_ctl -D "$DIR/data" -m fast stop >/dev/null 2>&1
fi
exit 0
