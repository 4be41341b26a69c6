#!/bin/bash
# Starts the ERP webhook's replacement (server.js) on 127.0.0.1:8153.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" ErpWebhook 8153
