#!/usr/bin/env bash
# Starts MariaDB (creating the database, its user and the schema when missing), builds the page
# and serves http://127.0.0.1:8080/TargetSale.aspx until stopped.
set -e
cd "$(dirname "$0")"
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
trap 'exit 143' TERM INT
if ! mariadb-admin ping >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql: /run/mysqld
    mariadbd --user=mysql & pids+=($!)
    for i in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -e "CREATE DATABASE IF NOT EXISTS pos; CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO 'pos'@'localhost'"
mariadb pos < src/schema.sql
dotnet build src/App.vbproj
fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=tcp:127.0.0.1:9081 & pids+=($!)
nginx -p "$PWD/" -c nginx.conf & pids+=($!)
wait
