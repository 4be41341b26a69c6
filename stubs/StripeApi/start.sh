#!/bin/bash
# Starts the Stripe API stand-in (server.js) on 127.0.0.1:8102 in the background, unless something already answers
# there.
exec bash "$(dirname "$0")/../../tools/start-node-stub.sh" StripeApi 8102
