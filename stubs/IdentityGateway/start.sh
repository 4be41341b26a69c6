#!/bin/bash
# Starts the identity and OTP gateway stand-in (server.js) on 127.0.0.1:8111 in the background,
# unless something already answers there, and waits until it answers. Log: /tmp/sistema/stubs/gateway.log
here=$(cd "$(dirname "$0")" && pwd)
port=8111
(exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0
mkdir -p /tmp/sistema/stubs
nohup node "$here/server.js" >/tmp/sistema/stubs/gateway.log 2>&1 </dev/null &
echo $! >/tmp/sistema/stubs/gateway.pid
n=0
until (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; do
    n=$((n + 1)); [ $n -lt 50 ] || { echo "the gateway stand-in did not start; see /tmp/sistema/stubs/gateway.log" >&2; exit 1; }
    sleep 0.2
done
echo "identity gateway stand-in on 127.0.0.1:$port"
