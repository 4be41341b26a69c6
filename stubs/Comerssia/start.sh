#!/bin/bash
# Starts Comerssia's stock page replacement (server.js) on 127.0.0.1:8142.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" Comerssia 8142
