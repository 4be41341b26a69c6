#!/bin/bash
# Starts the ERP webhook's replacement (server.js) on 127.0.0.1:8153 in the
# background, unless something already answers there. Log: /tmp/sistema/stubs/ErpWebhook.log
port=8153
(exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0
mkdir -p /tmp/sistema/stubs
nohup node "$(dirname "$0")/server.js" >/tmp/sistema/stubs/ErpWebhook.log 2>&1 </dev/null &
echo $! >/tmp/sistema/stubs/ErpWebhook.pid
for i in $(seq 40); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && exit 0; sleep 0.25; done
echo "the ERP webhook's replacement did not start; see /tmp/sistema/stubs/ErpWebhook.log" >&2; exit 1
