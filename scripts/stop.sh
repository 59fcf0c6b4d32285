#!/usr/bin/env bash
# Stops what scripts/start.sh brought up.
root=$(cd "$(dirname "$0")/.." && pwd)
run="$root/run"
[ -f "$run/nginx.pid" ] && nginx -c "$run/nginx.conf" -s stop
[ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null && rm -f "$run/fastcgi.pid"
if [ -f "$run/pgdata/postmaster.pid" ]; then
    if [ "$(id -u)" = 0 ]; then runuser -u postgres -- /usr/lib/postgresql/15/bin/pg_ctl -D "$run/pgdata" -w stop
    else /usr/lib/postgresql/15/bin/pg_ctl -D "$run/pgdata" -w stop; fi
fi
exit 0
