#!/bin/bash
# Starts the push notifications stand-in (server.js) on 127.0.0.1:8101 in the background, unless something already answers
# there, and waits until it answers. Log: /tmp/sistema/stubs/pushnotificaciones.log
here=$(cd "$(dirname "$0")" && pwd)
port=8101
(exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0
mkdir -p /tmp/sistema/stubs
nohup node "$here/server.js" >/tmp/sistema/stubs/pushnotificaciones.log 2>&1 </dev/null &
echo $! >/tmp/sistema/stubs/pushnotificaciones.pid
n=0
until (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; do
    n=$((n + 1)); [ $n -lt 50 ] || { echo "the push notifications stand-in did not start; see /tmp/sistema/stubs/pushnotificaciones.log" >&2; exit 1; }
    sleep 0.2
done
echo "the push notifications stand-in on 127.0.0.1:$port"
