#!/bin/bash
# Stops what host/start.sh started.
work=/tmp/sistema/host
repo=$(cd "$(dirname "$0")/.." && pwd)
if [ -f "$work/nginx.pid" ]; then
    nginx -p "$work/" -c "$repo/host/nginx.conf" -s stop
    for i in $(seq 1 20); do [ -f "$work/nginx.pid" ] || break; sleep 0.5; done
fi
if [ -f "$work/fastcgi.pid" ]; then
    pid=$(cat "$work/fastcgi.pid")
    kill "$pid" 2>/dev/null
    for i in $(seq 1 20); do kill -0 "$pid" 2>/dev/null || break; sleep 0.5; done
    kill -9 "$pid" 2>/dev/null
    rm -f "$work/fastcgi.pid"
fi
exit 0
