#!/bin/bash
# Starts the carriers' replacement (server.js, FedEx and Estafeta) on 127.0.0.1:8154 in the
# background, unless something already answers there. Log: /tmp/sistema/stubs/Carriers.log
port=8154
(exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0
mkdir -p /tmp/sistema/stubs
nohup node "$(dirname "$0")/server.js" >/tmp/sistema/stubs/Carriers.log 2>&1 </dev/null &
echo $! >/tmp/sistema/stubs/Carriers.pid
for i in $(seq 40); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0; sleep 0.25; done
echo "the carriers' replacement did not start; see /tmp/sistema/stubs/Carriers.log" >&2; exit 1
