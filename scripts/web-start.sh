#!/usr/bin/env bash
# Starts PaySlipServices (003) in its web host on 127.0.0.1: the database stand-in
# (scripts/db-start.sh), the password-service stand-in (stubs/PasswordService; its setup step
# writes the encrypted database passwords into .run/pwdstore) and nginx in front of
# fastcgi-mono-server4 (config: 003_PaySlipServices/host/). Builds both sites (unless
# WEB_START_NO_BUILD=1), deploys the build output into their bin/, (re)starts the host and prints
# the services' addresses. scripts/web-stop.sh stops what this started.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/.run
SITE=$ROOT/003_PaySlipServices/site
PWD_SITE=$ROOT/stubs/PasswordService/site
export MONO_IOMAP=all
cd "$ROOT"
mkdir -p "$RUN"

if [ "${WEB_START_NO_BUILD:-}" != 1 ]; then
    dotnet build -nologo -v q 003_PaySlipServices/src/PaySlipServices.csproj
    dotnet build -nologo -v q stubs/PasswordService/PasswordService.csproj
fi
# The stop stops the database only if this start brought it up.
PG_PORT=${ORA_PG_PORT:-55432}
pg_isready -q -h 127.0.0.1 -p "$PG_PORT" || touch "$RUN/web-started-db"
bash scripts/db-start.sh
bash scripts/web-stop.sh --host-only

mkdir -p "$SITE/bin" "$PWD_SITE/bin" "$RUN/nginx/logs" "$RUN/nginx/tmp"
cp -r 003_PaySlipServices/src/bin/Debug/net48/. "$SITE/bin/"
cp stubs/PasswordService/bin/Debug/net48/PasswordService.exe "$PWD_SITE/bin/"

# The password stand-in's setup: the database passwords (the roles' passwords that
# scripts/db-start.sh sets), each under the two keys of 003's Web.config.
key() { sed -n "s/.*key=\"$1\" value=\"\([^\"]*\)\".*/\1/p" "$SITE/Web.config"; }
mono "$PWD_SITE/bin/PasswordService.exe" "$RUN/pwdstore" "$(key Secretkey1)" "$(key Secretkey2)" ins=ins reins=reins

setsid fastcgi-mono-server4 --appconfigfile=003_PaySlipServices/host/apps.webapp --root="$ROOT" \
    --socket=tcp:127.0.0.1:58081 --logfile="$RUN/fastcgi.log" --loglevels=Standard \
    </dev/null >"$RUN/fastcgi.out" 2>&1 &
echo $! >"$RUN/fastcgi.pid"
nginx -p "$RUN/nginx/" -c "$ROOT/003_PaySlipServices/host/nginx.conf" -e logs/error.log

# The first request of each site starts its application: wait for both.
for url in http://127.0.0.1:58080/PaySlipService.asmx?wsdl http://127.0.0.1:58080/ConfPasswordUtility/Service1.asmx?wsdl; do
    for _ in $(seq 120); do curl -sf -o /dev/null "$url" && break; sleep 1; done
    curl -sf -o /dev/null "$url" || { echo "web host did not answer $url (see $RUN/fastcgi.out, $RUN/nginx/logs/error.log)" >&2; exit 1; }
done
echo "PaySlipService (ASMX, SOAP 1.1): http://127.0.0.1:58080/PaySlipService.asmx"
echo "Service1 (WCF, basicHttpBinding): http://127.0.0.1:58080/Service1.svc"
echo "Password service stand-in:       http://127.0.0.1:58080/ConfPasswordUtility/Service1.asmx"
