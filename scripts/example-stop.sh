#!/usr/bin/env bash
# Stops what scripts/example-start.sh started: nginx, fastcgi-mono-server4 and the translator
# stand-in, and the database stand-in if that start brought it up (not with --host-only).
set -uo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/.run
if [ -f "$RUN/example-nginx/nginx.pid" ]; then
    nginx -p "$RUN/example-nginx/" -c "$ROOT/examples/WebHost/host/nginx.conf" -e logs/error.log -s stop
    for _ in $(seq 20); do [ -f "$RUN/example-nginx/nginx.pid" ] || break; sleep 0.5; done
fi
for name in fastcgi translator; do
    if [ -f "$RUN/example-$name.pid" ]; then
        pid=$(cat "$RUN/example-$name.pid")
        kill "$pid" 2>/dev/null && for _ in $(seq 20); do kill -0 "$pid" 2>/dev/null || break; sleep 0.5; done
        kill -9 "$pid" 2>/dev/null
        rm -f "$RUN/example-$name.pid"
    fi
done
if [ "${1:-}" != --host-only ] && [ -f "$RUN/example-started-db" ]; then
    data=$(PGPASSWORD=postgres psql -h 127.0.0.1 -p "${ORA_PG_PORT:-55432}" -U postgres -d postgres -tAc 'show data_directory')
    if [ "$(id -u)" = 0 ]; then as=(runuser -u postgres --); else as=(); fi
    [ -n "$data" ] && "${as[@]}" /usr/lib/postgresql/15/bin/pg_ctl -D "$data" stop -m fast >/dev/null
    rm -f "$RUN/example-started-db"
fi
exit 0
