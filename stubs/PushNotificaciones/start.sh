#!/bin/bash
# Starts the push notifications stand-in (server.js) on 127.0.0.1:8101 in the background, unless something already answers
# there.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" PushNotificaciones 8101
