#!/bin/sh
# Stand-in for the HQ web service: builds stubs/HQ if needed and starts it in the background. Usage: start.sh [data folder]
set -e
here=$(cd "$(dirname "$0")" && pwd)
data=${1:-$here/data}
pidfile=${HQ_PIDFILE:-/tmp/vatgenerator-hq.pid}
log=${HQ_LOG:-/tmp/vatgenerator-hq.log}
dll=$here/bin/Release/net10.0/HQ.dll
if [ ! -f "$dll" ] || [ -n "$(find "$here" -maxdepth 1 \( -name '*.vb' -o -name '*.vbproj' \) -newer "$dll")" ]; then
  dotnet build "$here/HQ.vbproj" -c Release -m:1 -nologo -v q
fi
if [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; then
  echo "HQ stand-in already running (pid $(cat "$pidfile"))"; exit 0
fi
nohup dotnet "$dll" "$data" >"$log" 2>&1 &
echo $! >"$pidfile"
port=$(sed -n 's/^port=//p' "$data/settings")
for i in $(seq 1 50); do
  if grep -q listening "$log" 2>/dev/null; then echo "HQ stand-in on 127.0.0.1:$port (pid $(cat "$pidfile"), log $log)"; exit 0; fi
  kill -0 "$(cat "$pidfile")" 2>/dev/null || break
  sleep 0.2
done
echo "HQ stand-in failed to start, see $log" >&2; cat "$log" >&2; exit 1
