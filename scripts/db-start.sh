#!/usr/bin/env bash
# Starts MariaDB (SQL Server's place) with its own data folder .run/mariadb on
# 127.0.0.1:3306, and creates the user alratec and, when missing or empty, the databases behind
# the code's connection names, loaded with the class library's schema. Safe to run again while it runs.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/.run
data=$run/mariadb
model=$root/AlraTecPoSClassLibrary/src/Model
cnf=$run/mariadb.cnf
mkdir -p "$run"

cat >"$cnf" <<EOF
[client-server]
socket=$run/mariadb.sock
[mariadbd]
datadir=$data
pid-file=$run/mariadb.pid
log-error=$run/mariadb.err
bind-address=127.0.0.1
port=3306
user=root
lower_case_table_names=1
old_mode=NO_NULL_COLLATION_IDS
character-set-server=utf8mb4
collation-server=utf8mb4_general_ci
skip-name-resolve
EOF

sql() { mariadb --defaults-file="$cnf" -uroot "$@"; }

if [ ! -d "$data/mysql" ]; then
    mariadb-install-db --defaults-file="$cnf" --auth-root-authentication-method=socket --skip-test-db >"$run/mariadb-install.log" 2>&1
fi

if ! sql -e 'SELECT 1' >/dev/null 2>&1; then
    nohup mariadbd --defaults-file="$cnf" >/dev/null 2>&1 &
    for _ in $(seq 1 60); do
        sql -e 'SELECT 1' >/dev/null 2>&1 && break
        sleep 1
    done
    sql -e 'SELECT 1' >/dev/null || { tail -20 "$run/mariadb.err" >&2; exit 1; }
fi

sql -e "DROP USER IF EXISTS ''@'localhost', ''@'$(hostname)';
        CREATE USER IF NOT EXISTS 'alratec'@'localhost' IDENTIFIED BY 'alratec';
        CREATE USER IF NOT EXISTS 'alratec'@'127.0.0.1' IDENTIFIED BY 'alratec';"

# load DB FILE...: creates DB and loads the files when DB has no tables.
load() {
    sql -e "CREATE DATABASE IF NOT EXISTS \`$1\`;
            GRANT ALL ON \`$1\`.* TO 'alratec'@'localhost';
            GRANT ALL ON \`$1\`.* TO 'alratec'@'127.0.0.1';"
    local n
    n=$(sql -N -e "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = '$1'")
    if [ "$n" = 0 ]; then cat "${@:2}" | sql "$1"; fi
}

for db in alratecpos alratecweb alratecsuc; do load "$db" "$model/schema.sql" "$model/seed.sql"; done
load alratecgestor "$model/gestor.sql"
load alratecsap "$root/stubs/SapServer/sap.sql"
echo "MariaDB: 127.0.0.1:3306"
