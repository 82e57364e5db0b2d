#!/usr/bin/env bash
# Oracle's stand-in: creates (if missing) and starts a PostgreSQL 15 cluster with orafce on
# 127.0.0.1:$ORA_PG_PORT, then makes the Oracle users ins, reins and confsys (roles with schemas of
# the same name, passwords as their names) in database conf (the TNS alias), and loads
# stubs/OracleClient/compat.sql and db/*.sql in order. Safe to run again: what exists is kept and
# the same definitions are applied once more. The superuser is postgres (password postgres).
# Then stubs/coresystem/*.sql: stand-ins for the insurer's core-system routines.
#   ORA_PG_PORT  port (default 55432)
#   PGDATA_DIR   cluster folder (default <repo>/.run/pg)
set -euo pipefail
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
PORT="${ORA_PG_PORT:-55432}"
DATA="${PGDATA_DIR:-$ROOT/.run/pg}"
BIN=/usr/lib/postgresql/15/bin

# As root the cluster belongs to postgres; otherwise to whoever runs this.
AS=()
if [ "$(id -u)" = 0 ]; then AS=(runuser -u postgres --); fi
mkdir -p "$DATA" "$ROOT/.run"
# One start at a time (test projects run in parallel).
exec 9>"$ROOT/.run/db-start.lock"; flock 9
if [ "$(id -u)" = 0 ]; then
  chown postgres:postgres "$DATA"; chmod 700 "$DATA"
  # postgres may not reach a folder under a private home: then it keeps the cluster itself.
  if ! runuser -u postgres -- test -w "$DATA"; then
    DATA="/var/lib/postgresql/backend-$(printf %s "$ROOT" | cksum | cut -d' ' -f1)"
    mkdir -p "$DATA"; chown postgres:postgres "$DATA"; chmod 700 "$DATA"
  fi
fi

if [ ! -f "$DATA/PG_VERSION" ]; then
  pw="$(mktemp)"; echo postgres > "$pw"; chmod 644 "$pw"
  "${AS[@]}" "$BIN/initdb" -D "$DATA" -U postgres --pwfile="$pw" --auth-local=trust --auth-host=scram-sha-256 -E UTF8 --locale=C.UTF-8 >/dev/null
  rm -f "$pw"
fi

if ! "${AS[@]}" "$BIN/pg_ctl" -D "$DATA" status >/dev/null 2>&1; then
  "${AS[@]}" "$BIN/pg_ctl" -D "$DATA" -l "$DATA/server.log" -w \
    -o "-c listen_addresses=127.0.0.1 -p $PORT -c unix_socket_directories='$DATA'" start >/dev/null 9>&-
fi

psql() { PGOPTIONS="-c client_min_messages=warning" "${AS[@]}" "$BIN/psql" -h "$DATA" -p "$PORT" -U postgres -v ON_ERROR_STOP=1 -q "$@"; }

psql -d postgres <<'SQL'
DO $$
DECLARE r text;
BEGIN
  FOREACH r IN ARRAY ARRAY['ins', 'reins', 'confsys'] LOOP
    IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = r) THEN
      EXECUTE format('CREATE ROLE %I LOGIN PASSWORD %L', r, r);
    END IF;
  END LOOP;
END $$;
SELECT 'CREATE DATABASE conf' WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = 'conf') \gexec
ALTER DATABASE conf SET search_path = "$user", public, oracle, pg_catalog;
-- Date text is read day first, as the product writes it (culture en-US with dd/MM/yyyy).
ALTER DATABASE conf SET DateStyle = 'ISO, DMY';
SQL

psql -d conf <<'SQL'
CREATE EXTENSION IF NOT EXISTS orafce;
CREATE SCHEMA IF NOT EXISTS ins AUTHORIZATION ins;
CREATE SCHEMA IF NOT EXISTS reins AUTHORIZATION reins;
CREATE SCHEMA IF NOT EXISTS confsys AUTHORIZATION confsys;
SQL

for f in "$ROOT/stubs/OracleClient/compat.sql" "$ROOT"/db/*.sql "$ROOT"/stubs/coresystem/*.sql; do
  if [ -f "$f" ]; then psql -d conf -f - < "$f"; fi
done

# Each user reaches the others' objects by their qualified names, as the code writes them.
psql -d conf <<'SQL'
DO $$
DECLARE s text; r text;
BEGIN
  FOREACH s IN ARRAY ARRAY['ins', 'reins', 'confsys'] LOOP
    FOREACH r IN ARRAY ARRAY['ins', 'reins', 'confsys'] LOOP
      EXECUTE format('GRANT USAGE ON SCHEMA %I TO %I', s, r);
      EXECUTE format('GRANT ALL ON ALL TABLES IN SCHEMA %I TO %I', s, r);
      EXECUTE format('GRANT ALL ON ALL SEQUENCES IN SCHEMA %I TO %I', s, r);
      EXECUTE format('GRANT EXECUTE ON ALL FUNCTIONS IN SCHEMA %I TO %I', s, r);
    END LOOP;
  END LOOP;
END $$;
SQL

echo "PostgreSQL (Oracle stand-in) on 127.0.0.1:$PORT, database conf, users ins/reins/confsys ($DATA)"
