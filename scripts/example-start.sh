#!/usr/bin/env bash
# Starts the example web host (examples/WebHost) on 127.0.0.1: the database stand-in
# (scripts/db-start.sh), the translator's remoting stand-in (stubs/translatorLib, port 58182) and
# nginx (58180) in front of fastcgi-mono-server4 (58181). Builds the site's code (unless
# WEB_START_NO_BUILD=1), copies it into examples/WebHost/bin, (re)starts the host and prints its
# pages. scripts/example-stop.sh stops what this started.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/.run
SITE=$ROOT/examples/WebHost
export MONO_IOMAP=all
cd "$ROOT"
mkdir -p "$RUN"

if [ "${WEB_START_NO_BUILD:-}" != 1 ]; then
    dotnet build -nologo -v q examples/WebHost/src/WebHost.vbproj
fi
PG_PORT=${ORA_PG_PORT:-55432}
pg_isready -q -h 127.0.0.1 -p "$PG_PORT" || touch "$RUN/example-started-db"
bash scripts/db-start.sh
bash scripts/example-stop.sh --host-only

mkdir -p "$SITE/bin" "$RUN/example-nginx/logs" "$RUN/example-nginx/tmp"
cp -r examples/WebHost/src/bin/Debug/net48/. "$SITE/bin/"
# GeneralServiceBL's mail writes its attachments into attach/ of the site, beside its images.
mkdir -p "$SITE/attach"; cp 002_GeneralServiceBL/src/attach/* "$SITE/attach/"

setsid mono "$SITE/bin/translatorLib.exe" 58182 </dev/null >"$RUN/example-translator.out" 2>&1 &
echo $! >"$RUN/example-translator.pid"
# The pages reach the translator at once: wait until it listens.
for _ in $(seq 60); do (exec 3<>/dev/tcp/127.0.0.1/58182) 2>/dev/null && break; sleep 0.5; done
setsid fastcgi-mono-server4 /applications=/:examples/WebHost/ --root="$ROOT" \
    --socket=tcp:127.0.0.1:58181 --logfile="$RUN/example-fastcgi.log" --loglevels=Standard \
    </dev/null >"$RUN/example-fastcgi.out" 2>&1 &
echo $! >"$RUN/example-fastcgi.pid"
nginx -p "$RUN/example-nginx/" -c "$ROOT/examples/WebHost/host/nginx.conf" -e logs/error.log

# The first request starts the application: wait for it.
url=http://127.0.0.1:58180/translate.ashx?text=ready
for _ in $(seq 120); do
    case $(curl -s -o /dev/null -w '%{http_code}' "$url") in 000|502|503) sleep 1;; *) break;; esac
done
curl -sf -o /dev/null "$url" || { echo "example host failed on $url (see $RUN/example-fastcgi.out, $RUN/example-nginx/logs/error.log)" >&2; exit 1; }
echo "Translation:          http://127.0.0.1:58180/translate.ashx?text=...&key=...[&lang=...][&multilingual=No]"
echo "ADO helpers:          http://127.0.0.1:58180/ado.ashx"
echo "Messages:             http://127.0.0.1:58180/message.aspx?msgid=...&prod=...&values=...&error=..."
echo "Escalation:           http://127.0.0.1:58180/escalate.ashx   (mail: scripts/mail-sms-start.sh)"
