#!/usr/bin/env bash
# Stops the MariaDB that db-start.sh started.
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/.run
[ -f "$run/mariadb.pid" ] || exit 0
pid=$(cat "$run/mariadb.pid")
kill "$pid" 2>/dev/null || exit 0
for _ in $(seq 1 60); do
    kill -0 "$pid" 2>/dev/null || exit 0
    sleep 1
done
