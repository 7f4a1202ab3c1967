#!/usr/bin/env bash
# ./run.sh start: builds the site, makes its database from src/App_Data/schema.sql if missing, and serves it at http://127.0.0.1:8117/ until stopped.
# ./run.sh test: builds it, starts it in the background, runs every test against it, then stops it.
set -e
cd "$(dirname "$0")"
export PATH="$PWD/stubs:$PATH"
dotnet build stubs/LinqSqlite
dotnet build src
[ -f src/App_Data/MelviBex.db ] || sqlite3 src/App_Data/MelviBex.db < src/App_Data/schema.sql
fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=tcp:127.0.0.1:9117 &
nginx -p "$PWD" -c nginx.conf &
trap 'kill $(jobs -p)' EXIT
if [ "$1" = test ]; then
    for i in $(seq 60); do curl -s -o /dev/null http://127.0.0.1:8117/ && break; sleep 2; done
    dotnet test tests
else
    wait
fi
