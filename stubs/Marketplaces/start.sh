#!/bin/bash
# Starts the marketplaces' replacement (server.js) on 127.0.0.1:8151.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" Marketplaces 8151
