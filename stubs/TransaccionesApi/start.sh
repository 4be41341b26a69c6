#!/bin/bash
# Starts the transactions API's replacement (server.js) on 127.0.0.1:8155.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" TransaccionesApi 8155
