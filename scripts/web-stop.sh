#!/usr/bin/env bash
# Stops what scripts/web-start.sh started: nginx and fastcgi-mono-server4, and the database
# stand-in if that start brought it up (not with --host-only).
set -uo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/.run
if [ -f "$RUN/nginx/nginx.pid" ]; then
    nginx -p "$RUN/nginx/" -c "$ROOT/003_PaySlipServices/host/nginx.conf" -e logs/error.log -s stop
    for _ in $(seq 20); do [ -f "$RUN/nginx/nginx.pid" ] || break; sleep 0.5; done
fi
if [ -f "$RUN/fastcgi.pid" ]; then
    pid=$(cat "$RUN/fastcgi.pid")
    kill "$pid" 2>/dev/null && for _ in $(seq 20); do kill -0 "$pid" 2>/dev/null || break; sleep 0.5; done
    kill -9 "$pid" 2>/dev/null
    rm -f "$RUN/fastcgi.pid"
fi
if [ "${1:-}" != --host-only ] && [ -f "$RUN/web-started-db" ]; then
    data=$(PGPASSWORD=postgres psql -h 127.0.0.1 -p "${ORA_PG_PORT:-55432}" -U postgres -d postgres -tAc 'show data_directory')
    if [ "$(id -u)" = 0 ]; then as=(runuser -u postgres --); else as=(); fi
    [ -n "$data" ] && "${as[@]}" /usr/lib/postgresql/15/bin/pg_ctl -D "$data" stop -m fast >/dev/null
    rm -f "$RUN/web-started-db"
fi
exit 0
