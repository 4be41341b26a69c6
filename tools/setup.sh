#!/usr/bin/env bash
# Installs what a clean Debian machine lacks to build, test and start the system.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
need=""
for p in mono-complete mono-fastcgi-server4 nginx-light xvfb postgresql wkhtmltopdf cups printer-driver-cups-pdf trayer xdotool; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -q
  apt-get install -y -q $need
fi
