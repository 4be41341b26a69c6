#!/bin/bash
# Starts the Banorte payment page's stand-in (server.js) on 127.0.0.1:8156.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" PagoBanorte 8156
