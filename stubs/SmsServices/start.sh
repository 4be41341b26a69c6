#!/bin/bash
# Starts the SMS services stand-in (server.js: contactosolutions and elibom) on 127.0.0.1:8131.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" SmsServices 8131
