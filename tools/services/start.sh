#!/usr/bin/env bash
# Starts the local servers that the programs call, each on 127.0.0.1 with its data under /tmp/sistema:
# SMTP (maildev: 1025, its REST API on 1080), CouchDB (pouchdb-server: 5984, with the databases
# the code expects), Azure blobs (azurite: 10000, with the container "sistema") and MariaDB (3306,
# loading db/mariadb/*.sql). A server that already answers is left as it is. Logs: /tmp/sistema/<name>/log.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../.." && pwd)
run=/tmp/sistema
bin=$here/node_modules/.bin

answers() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
waitfor() {
    for i in $(seq 120); do answers $1 && return 0; sleep 0.5; done
    echo "$2 did not start on 127.0.0.1:$1; see $run/$2/log" >&2; return 1
}
# start NAME PORT COMMAND...: runs the command in the background in $run/NAME unless PORT answers.
start() {
    local name=$1 port=$2; shift 2
    mkdir -p "$run/$name"
    answers $port || (cd "$run/$name" && nohup "$@" >"$run/$name/log" 2>&1 &)
    waitfor $port $name
}

start maildev 1025 "$bin/maildev" --ip 127.0.0.1 --web-ip 127.0.0.1 -s 1025 -w 1080 --mail-directory "$run/maildev/mail"
waitfor 1080 maildev

mkdir -p "$run/couchdb/data"
start couchdb 5984 "$bin/pouchdb-server" -o 127.0.0.1 -p 5984 -d "$run/couchdb/data/" -c "$run/couchdb/config.json" -n
# M3's CouchDB classes write into these two without creating them (412: it is there already).
for db in maestro carritos; do curl -s -o /dev/null -X PUT "http://127.0.0.1:5984/$db"; done

start azurite 10000 "$bin/azurite-blob" --blobHost 127.0.0.1 --blobPort 10000 -l "$run/azurite/data"
# StorageCloud uses its pathBase as the container and never creates it.
node "$here/container.js" sistema

d=$run/mariadb
if ! answers 3306; then
    mkdir -p "$d"
    [ -d "$d/data/mysql" ] || mariadb-install-db --no-defaults --datadir="$d/data" --user="$(id -un)" --skip-test-db >"$d/log" 2>&1
    nohup mariadbd --no-defaults --datadir="$d/data" --socket="$d/mariadb.sock" --pid-file="$d/mariadb.pid" \
        --port=3306 --bind-address=127.0.0.1 --user="$(id -un)" --log-error="$d/log" >/dev/null 2>&1 &
fi
waitfor 3306 mariadb
for f in "$root"/db/mariadb/*.sql; do
    [ -S "$d/mariadb.sock" ] && mariadb --no-defaults -S "$d/mariadb.sock" <"$f"
done
echo "maildev on 127.0.0.1:1025 (REST API 1080), pouchdb-server on 5984, azurite blobs on 10000, MariaDB on 3306"
