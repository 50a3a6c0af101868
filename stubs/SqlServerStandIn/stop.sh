#!/bin/bash
# Stand-in: stops what start.sh started on port $STANDIN_PORT (default 14330) and removes its cluster.
PORT=${STANDIN_PORT:-14330}
STATE=/tmp/sqlstandin-$PORT
[ -f "$STATE/standin.pid" ] && kill "$(cat "$STATE/standin.pid")" 2>/dev/null
if [ -d "$STATE/data" ]; then
    if [ "$(id -u)" = 0 ]; then
        runuser -u postgres -- /usr/lib/postgresql/15/bin/pg_ctl -D "$STATE/data" -m fast -w stop
    else
        /usr/lib/postgresql/15/bin/pg_ctl -D "$STATE/data" -m fast -w stop
    fi
fi
rm -rf "$STATE"
