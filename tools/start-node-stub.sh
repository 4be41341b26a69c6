#!/bin/bash
# start-node-stub.sh NAME PORT: starts stubs/NAME/server.js with node on 127.0.0.1:PORT in the
# background, unless something already answers there, and waits until it answers.
# Log and pid: /tmp/sistema/stubs/NAME.log, NAME.pid
name=$1 port=$2
(exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0
mkdir -p /tmp/sistema/stubs
nohup node "$(dirname "$0")/../stubs/$name/server.js" >/tmp/sistema/stubs/$name.log 2>&1 </dev/null &
echo $! >/tmp/sistema/stubs/$name.pid
for i in $(seq 40); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0; sleep 0.25; done
echo "$name did not start on 127.0.0.1:$port; see /tmp/sistema/stubs/$name.log" >&2; exit 1
