#!/bin/bash
# Stand-in: starts the SQL Server stand-in for runs and tests. A private PostgreSQL 15 cluster in a
# temporary folder on 127.0.0.1, database sportdb with schema dbo, then the stand-in on TDS port
# $STANDIN_PORT (default 14330) with 002_sybelio/src/SportDB.sql and any .sql files given as
# arguments loaded through it. stop.sh beside this file ends both.
# STANDIN_DATEORDER (MDY, or DMY for a German server) is the order of d/m/yyyy date literals.
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
ROOT=$(cd "$HERE/../.." && pwd)
PORT=${STANDIN_PORT:-14330}
PGPORT=${STANDIN_PGPORT:-$((PORT + 1))}
STATE=/tmp/sqlstandin-$PORT
PGBIN=/usr/lib/postgresql/15/bin
EXE=$HERE/bin/Debug/net48/SqlServerStandIn.exe

if [ -f "$STATE/standin.pid" ] && kill -0 "$(cat "$STATE/standin.pid")" 2>/dev/null; then
    echo "stand-in already running on $PORT"; exit 0
fi
"$HERE/stop.sh" >/dev/null 2>&1 || true

# initdb refuses root: the cluster belongs to the postgres user.
pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
mkdir -p "$STATE"
[ "$(id -u)" = 0 ] && chown postgres "$STATE"
pg "$PGBIN/initdb" -D "$STATE/data" -U postgres -A trust >"$STATE/initdb.log"
pg "$PGBIN/pg_ctl" -D "$STATE/data" -l "$STATE/postgres.log" -w \
    -o "-c listen_addresses=127.0.0.1 -p $PGPORT -k $STATE -c fsync=off" start >/dev/null
pg "$PGBIN/psql" -q -h 127.0.0.1 -p "$PGPORT" -U postgres -d postgres -v ON_ERROR_STOP=1 \
    -c "CREATE DATABASE sportdb" \
    -c "ALTER DATABASE sportdb SET search_path = dbo, public" \
    -c "ALTER DATABASE sportdb SET DateStyle = 'ISO, ${STANDIN_DATEORDER:-MDY}'"
pg "$PGBIN/psql" -q -h 127.0.0.1 -p "$PGPORT" -U postgres -d sportdb -v ON_ERROR_STOP=1 -c "CREATE SCHEMA dbo"

if [ ! -f "$EXE" ] || [ -n "$(find "$HERE" -maxdepth 1 -newer "$EXE" \( -name '*.vb' -o -name '*.vbproj' \))" ]; then
    dotnet build "$HERE" >"$STATE/build.log" 2>&1 || { tail -20 "$STATE/build.log"; exit 1; }
fi

mono "$EXE" "$PORT" "Host=127.0.0.1;Port=$PGPORT;Username=postgres;Database=sportdb" \
    "$ROOT/002_sybelio/src/SportDB.sql" "$@" >"$STATE/standin.log" 2>&1 &
echo $! >"$STATE/standin.pid"
for i in $(seq 120); do
    grep -q "listening on" "$STATE/standin.log" && { echo "stand-in listening on 127.0.0.1:$PORT (log $STATE/standin.log)"; exit 0; }
    kill -0 "$(cat "$STATE/standin.pid")" 2>/dev/null || break
    sleep 0.5
done
cat "$STATE/standin.log"; echo "stand-in did not start"; exit 1
