#!/usr/bin/env bash
# Stops what start.sh started.
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/.run
[ -f "$run/nginx.pid" ] && nginx -c "$run/nginx.conf" -s stop 2>/dev/null
for f in "$run"/*.pid; do
    [ -f "$f" ] || continue
    case $f in */nginx.pid|*/mariadb.pid) continue ;; esac
    kill "$(cat "$f")" 2>/dev/null; rm -f "$f"
done
"$root/scripts/db-stop.sh" 2>/dev/null || true
