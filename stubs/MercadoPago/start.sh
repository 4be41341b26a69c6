#!/bin/bash
# Starts Mercado Pago's payments API replacement (server.js) on 127.0.0.1:8141.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" MercadoPago 8141
