#!/bin/bash
# Starts/stops the private MariaDB instance and the SQL Server stand-in in front of it.
#   db.sh start   fresh data folder, database `spread` (user spread/spread), database/schema.sql,
#                 then the stand-in (built beforehand) on 127.0.0.1:1433
#   db.sh stop
# Env: SPREAD_DB_DIR (data folder, default /tmp/spread-db), SPREAD_SCHEMA (schema file),
#      SQLSERVER_DLL (stand-in build output).
set -e
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../.." && pwd)
dir=${SPREAD_DB_DIR:-/tmp/spread-db}
schema=${SPREAD_SCHEMA:-$root/database/schema.sql}
sock=$dir/mysql.sock

port_open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

stop_pid() { # pidfile
    [ -f "$1" ] || return 0
    local pid; pid=$(cat "$1")
    if kill "$pid" 2>/dev/null; then
        for _ in $(seq 1 100); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
    fi
    rm -f "$1"
}

stop() {
    stop_pid "$dir/sqlserver.pid"
    stop_pid "$dir/mariadb.pid"
}

start() {
    stop
    dll=${SQLSERVER_DLL:-$(ls -t "$here"/bin/*/net10.0/SqlServer.dll 2>/dev/null | head -1)}
    [ -n "$dll" ] && [ -f "$dll" ] || { echo "db.sh: build stubs/SqlServer first" >&2; exit 1; }
    if port_open 3306 || port_open 1433; then echo "db.sh: port 3306 or 1433 is already in use" >&2; exit 1; fi
    rm -rf "$dir"; mkdir -p "$dir/data"
    mysql_install_db --no-defaults --user=root --datadir="$dir/data" --auth-root-authentication-method=normal \
        --lower-case-table-names=1 >"$dir/install.log" 2>&1
    mariadbd --no-defaults --user=root --datadir="$dir/data" --socket="$sock" --pid-file="$dir/mariadb.pid" \
        --bind-address=127.0.0.1 --port=3306 --lower-case-table-names=1 --skip-log-bin \
        --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
        --log-error="$dir/mariadb.err" >/dev/null 2>&1 &
    for _ in $(seq 1 300); do [ -S "$sock" ] && mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1 && break; sleep 0.1; done
    mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1 || { echo "db.sh: MariaDB did not start, see $dir/mariadb.err" >&2; exit 1; }
    mariadb --socket="$sock" -uroot <<'SQL'
CREATE DATABASE spread CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER 'spread'@'localhost' IDENTIFIED BY 'spread';
CREATE USER 'spread'@'127.0.0.1' IDENTIFIED BY 'spread';
GRANT ALL PRIVILEGES ON *.* TO 'spread'@'localhost' WITH GRANT OPTION;
GRANT ALL PRIVILEGES ON *.* TO 'spread'@'127.0.0.1' WITH GRANT OPTION;
SQL
    if [ -f "$schema" ]; then
        mariadb --socket="$sock" -uroot spread <"$schema"
    else
        echo "db.sh: no schema at $schema (empty database)" >&2
    fi
    SQLSERVER_MARIADB="Server=127.0.0.1;Port=3306;User ID=spread;Password=spread" \
        nohup dotnet "$dll" >"$dir/sqlserver.log" 2>&1 &
    echo $! >"$dir/sqlserver.pid"
    for _ in $(seq 1 300); do port_open 1433 && break; sleep 0.1; done
    port_open 1433 || { echo "db.sh: the stand-in did not start, see $dir/sqlserver.log" >&2; exit 1; }
    echo "database ready: MariaDB 127.0.0.1:3306 (socket $sock), SQL Server stand-in 127.0.0.1:1433"
}

case "$1" in
    start) start ;;
    stop) stop ;;
    *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
