#!/usr/bin/env bash
# Installs what is missing, builds the solution, starts PostgreSQL with the SQL Server stand-in and the local servers,
# then the eight web apps behind nginx on http://127.0.0.1:8080.
set -euo pipefail
cd "$(dirname "$0")"
tools/setup.sh
export MONO_IOMAP=all
dotnet build Sistema.slnx -v q -nologo
tools/servers.sh
host/start.sh
