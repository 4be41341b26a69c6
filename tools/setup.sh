#!/usr/bin/env bash
# Installs what a clean Debian machine lacks to build, test and start the system.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
need=""
for p in mono-complete mono-fastcgi-server4 nginx-light xvfb postgresql wkhtmltopdf cups printer-driver-cups-pdf trayer xdotool mariadb-server openssl; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
command -v node >/dev/null || need="$need nodejs npm"
if [ -n "$need" ]; then
  apt-get update -q
  apt-get install -y -q $need
fi
# The local servers' npm packages (maildev, pouchdb-server, azurite: tools/services/package-lock.json).
services=$(dirname "$0")/services
[ -d "$services/node_modules" ] || (cd "$services" && npm ci --prefer-offline --no-audit --no-fund) ||
  { echo "npm ci in $services failed: it needs the npm registry or its packages in the npm cache" >&2; exit 1; }
