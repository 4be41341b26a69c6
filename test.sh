#!/usr/bin/env bash
# Installs what is missing, builds the whole solution and runs every test project.
set -euo pipefail
cd "$(dirname "$0")"
tools/setup.sh
export MONO_IOMAP=all
dotnet build Sistema.slnx -v q -nologo
# The tests reach the database through the SQL Server stand-in (PostgreSQL behind it) and the other local servers.
tools/servers.sh
log=$(mktemp)
set +e
# Test classes run one at a time: Mono 6.8 was seen to crash now and then starting them in parallel.
dotnet test Sistema.slnx --no-build -nologo -m:1 -- xUnit.ParallelizeTestCollections=false 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
set -e
# One closing line over all test assemblies.
awk '/^(Passed|Failed)!/ { for (i=1;i<=NF;i++) { if ($i=="Failed:") f+=$(i+1); if ($i=="Passed:") p+=$(i+1) } }
     END { printf "%d passed, %d failed\n", p, f }' FS='[ ,]+' "$log"
rm -f "$log"
exit $rc
