#!/usr/bin/env bash
# Starts the local servers that the programs call: PostgreSQL with the SQL Server stand-in, the
# services of tools/services (SMTP, CouchDB, Azure blobs, MariaDB), then every other stand-in server
# in stubs/ (each stubs/<Name>/start.sh). Each start.sh leaves a server that already answers as it is.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/SqlServerStandIn/start.sh
bash tools/services/start.sh
for s in stubs/*/start.sh; do
    [ "$s" = stubs/SqlServerStandIn/start.sh ] || bash "$s"
done
