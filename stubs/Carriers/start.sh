#!/bin/bash
# Starts the carriers' replacement (server.js: FedEx and Estafeta) on 127.0.0.1:8154.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" Carriers 8154
