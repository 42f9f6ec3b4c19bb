#!/usr/bin/env bash
# Builds the application and serves src/ on http://127.0.0.1:8080/ through fastcgi-mono-server4 behind nginx, with MariaDB.
#   bash run.sh test    runs the tests, then stops what it started
#   bash run.sh start   loads the sample data and serves until stopped
set -euo pipefail
cd "$(dirname "$0")"
case "${1:-}" in test|start) ;; *) echo "usage: bash run.sh test|start" >&2; exit 2 ;; esac

missing=$(for p in mono-complete mono-fastcgi-server4 nginx-light mariadb-server; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi

mkdir -p .run
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
wait_for() { for _ in $(seq 120); do "$@" >/dev/null 2>&1 && return; sleep 1; done; echo "gave up waiting for: $*" >&2; exit 1; }

if ! mysqladmin ping >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    mariadbd --user=mysql >.run/mariadb.log 2>&1 & pids+=($!)
    wait_for mysqladmin ping
fi
mysql -uroot <<'SQL'
CREATE DATABASE IF NOT EXISTS security;
CREATE USER IF NOT EXISTS 'security'@'localhost' IDENTIFIED BY 'security';
GRANT ALL ON security.* TO 'security'@'localhost';
SQL
mysql -uroot security < src/App_Data/schema.sql

dotnet build src
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >.run/fastcgi.log 2>&1 & pids+=($!)
nginx -p "$PWD/" -c nginx.conf & pids+=($!)
wait_for curl -sf http://127.0.0.1:8080/SignIn.axd

if [ "$1" = test ]; then
    dotnet test tests
else
    mysql -uroot security < stubs/sampledata.sql
    echo "Serving on http://127.0.0.1:8080/folder.aspx?HostID=1 until stopped (Ctrl+C)."
    wait
fi
