#!/bin/sh
# Stand-in for the HQ web service: stops the instance that start.sh started.
pidfile=${HQ_PIDFILE:-/tmp/vatgenerator-hq.pid}
[ -f "$pidfile" ] || exit 0
kill "$(cat "$pidfile")" 2>/dev/null
rm -f "$pidfile"
