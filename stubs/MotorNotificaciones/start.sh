#!/bin/bash
# Starts the notification engine stand-in (server.js: sends the queued mail to the SMTP server) on
# 127.0.0.1:8103 in the background, unless something already answers there.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" MotorNotificaciones 8103
