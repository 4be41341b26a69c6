#!/bin/bash
# Starts PostgreSQL 15 (Debian's cluster 15/main), creates the database "sistema" and loads
# compat.sql and db/*.sql into it (they can be loaded again; a database they no longer load into
# is made again), then starts the SQL Server stand-in
# on 127.0.0.1:1433 in the background and waits until it answers. Log: /tmp/sqlserver-standin.log
set -e
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../.." && pwd)
db=${STANDIN_DB:-sistema}
port=${STANDIN_PORT:-1433}

pg_lsclusters -h | grep -q '^15 *main ' || pg_createcluster 15 main
pg_lsclusters -h | grep -q '^15 *main .*online' || pg_ctlcluster 15 main start
for i in $(seq 30); do pg_isready -q && break; sleep 1; done

me=$(id -un)
if [ "$me" != postgres ]; then
    su postgres -c "psql -tAc \"select 1 from pg_roles where rolname = '$me'\"" | grep -q 1 || su postgres -c "createuser -s '$me'"
fi
# The apps' journal and e-invoice folders are named after the database's ids (IdDiario, IdM3), which a new database gives again.
made() { createdb "$db"; rm -rf /tmp/sistema/diario /tmp/sistema/files/Docs/*/FacturaElectronica/Generacion; }
psql -d postgres -tAc "select 1 from pg_database where datname = '$db'" | grep -q 1 || made
load() {
    for f in "$here/compat.sql" "$root"/db/*.sql; do
        PGOPTIONS="-c client_min_messages=warning" psql -q -v ON_ERROR_STOP=1 -d "$db" -f "$f" >/dev/null || return 1
    done
}
# A database left by an older checkout may lack a column that the files now create: it is made again.
load 2>/dev/null || { echo "database $db made again from db/*.sql"; dropdb --force "$db"; made; load; }

if (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; then
    echo "something already answers on 127.0.0.1:$port (stand-in left running)"; exit 0
fi
out=${STANDIN_OUT:-/tmp/sqlserver-standin}
dotnet build "$here/SqlServerStandIn.csproj" -c Release -o "$out" -p:BaseIntermediateOutputPath=/tmp/sqlserver-standin-obj/ -v q -nologo >/dev/null
STANDIN_PG="${STANDIN_PG:-Host=/var/run/postgresql;Database=$db;Pooling=false}" STANDIN_PORT=$port \
    nohup dotnet "$out/SqlServerStandIn.dll" >/tmp/sqlserver-standin.log 2>&1 &
echo $! >/tmp/sqlserver-standin.pid
for i in $(seq 60); do
    (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && { echo "SQL Server stand-in on 127.0.0.1:$port, PostgreSQL database $db"; exit 0; }
    sleep 0.5
done
echo "the stand-in did not start; see /tmp/sqlserver-standin.log" >&2
exit 1
