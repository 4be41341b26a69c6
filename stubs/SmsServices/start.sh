#!/bin/bash
# Starts the SMS services stand-in (server.js: contactosolutions and elibom) on 127.0.0.1:8131 in
# the background, unless something already answers there, and waits until it answers.
# Log: /tmp/sistema/stubs/sms.log
here=$(cd "$(dirname "$0")" && pwd)
port=8131
(exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0
mkdir -p /tmp/sistema/stubs
nohup node "$here/server.js" >/tmp/sistema/stubs/sms.log 2>&1 </dev/null &
echo $! >/tmp/sistema/stubs/sms.pid
n=0
until (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; do
    n=$((n + 1)); [ $n -lt 50 ] || { echo "the SMS stand-in did not start; see /tmp/sistema/stubs/sms.log" >&2; exit 1; }
    sleep 0.2
done
echo "SMS services stand-in on 127.0.0.1:$port"
