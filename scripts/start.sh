#!/usr/bin/env bash
# Starts the whole back end on this machine: MariaDB (creating and loading the databases when
# empty), the stand-ins of stubs/, the Web API under fastcgi-mono-server4 behind nginx.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/.run
mkdir -p "$run"
export MONO_IOMAP=all

# MexicoTime asks for the Windows zone id.
ln -sfn America/Mexico_City "/usr/share/zoneinfo/Central Standard Time (Mexico)"

"$root/scripts/db-start.sh"

# start_bg NAME COMMAND...: runs a program in the background, its pid in .run/NAME.pid.
start_bg() {
    local name=$1; shift
    if [ -f "$run/$name.pid" ] && kill -0 "$(cat "$run/$name.pid")" 2>/dev/null; then return; fi
    nohup "$@" >"$run/$name.log" 2>&1 &
    echo $! >"$run/$name.pid"
}

start_bg sap mono "$root/stubs/SapServer/bin/Debug/SapServer.exe" 8091
mkdir -p "$run/pac"
start_bg pac mono "$root/stubs/PacServer/bin/Debug/PacServer.exe" 8090 "$run/pac/timbrados.txt"

web=$root/004_AlraTecPoSWebAPI/src
mkdir -p "$web/uploads" "$web/cfdi" "$web/tmp" "$web/images/productos" "$web/images/promociones"
start_bg fastcgi fastcgi-mono-server4 --applications=/:"$web" --socket=tcp:127.0.0.1:9000
sed -e "s|@RUN@|$run|g" -e "s|@WEB@|$web|g" "$root/scripts/nginx.conf.in" >"$run/nginx.conf"
[ -f "$run/nginx.pid" ] && kill -0 "$(cat "$run/nginx.pid")" 2>/dev/null || nginx -c "$run/nginx.conf"

for _ in $(seq 1 120); do
    curl -s -o /dev/null -m 60 http://127.0.0.1:8080/ && break
    sleep 1
done
echo "Web API: http://127.0.0.1:8080/"
