#!/bin/bash
# Starts the identity and OTP gateway stand-in (server.js) on 127.0.0.1:8111.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" IdentityGateway 8111
