#!/usr/bin/env bash
# Starts the program here: MariaDB with the schema, the pay API stand-in (stubs/PayApi), then the program
# under Mono on the current DISPLAY. Closing the main window (or the login window) ends it all.
set -euo pipefail
cd "$(dirname "$0")"
if ! mysqladmin ping >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    (mysqld_safe >/tmp/mysqld.log 2>&1 &)
    until mysqladmin ping >/dev/null 2>&1; do sleep 1; done
fi
mysql < src/schema.sql
dotnet build src/part.vbproj
dotnet build stubs/PayApi/PayApi.vbproj
mono stubs/PayApi/bin/Debug/net48/PayApi.exe 18080 &
pay=$!
trap 'kill $pay' EXIT
mono src/bin/Debug/net48/part.exe
