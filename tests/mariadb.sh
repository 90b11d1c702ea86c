#!/usr/bin/env bash
# Runs the command given to it beside a throwaway MariaDB server on 127.0.0.1:3307,
# in its default strict sql_mode, with database pos holding src/Schema.sql; BELTERIA_DB points at it.
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
if ! command -v mariadbd >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
data=$(mktemp -d)
mariadb-install-db --no-defaults --datadir="$data" >/dev/null
mariadbd --no-defaults --user=root --skip-grant-tables --datadir="$data" --socket="$data/sock" \
    --bind-address=127.0.0.1 --port=3307 >"$data/log" 2>&1 &
pid=$!
trap 'kill $pid; wait $pid; rm -rf "$data"' EXIT
for _ in $(seq 60); do
    mariadb-admin --no-defaults --socket="$data/sock" ping >/dev/null 2>&1 && break
    sleep 1
done
mariadb --no-defaults --socket="$data/sock" -e "CREATE DATABASE pos"
mariadb --no-defaults --socket="$data/sock" pos <"$root/src/Schema.sql"
export BELTERIA_DB="Server=127.0.0.1;Port=3307;Database=pos;User ID=root"
set +e
"$@"
