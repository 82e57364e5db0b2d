#!/usr/bin/env bash
# Starts the stand-ins of the mail server and the SMS gateway on 127.0.0.1 (safe to run again):
#  - SMTP: Debian's python3-aiosmtpd on $SMTP_PORT (2525), plain SMTP. Mono's System.Web.Mail
#    connects to the port of the CDO field smtpserverport, says EHLO and STARTTLS, and goes on in
#    plain text when the server offers no TLS (with TLS it would check the certificate against
#    Mono's trust store); with smtpauthenticate 1 it sends no AUTH. Each mail it receives is a file
#    in the Maildir .run/mail/new/.
#  - SMS gateway: stubs/SmsGateway/sms_gateway.py on $SMS_PORT (58090), accepting only the user
#    $SMS_USER and password $SMS_PASSWORD (as systemSMSUserID/systemSMSUserPWD in the App.config
#    files); each message is a line of .run/sms/messages.txt.
set -euo pipefail
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
RUN="$ROOT/.run"
SMTP_PORT="${SMTP_PORT:-2525}" SMS_PORT="${SMS_PORT:-58090}"
SMS_USER="${SMS_USER:-backend}" SMS_PASSWORD="${SMS_PASSWORD:-sms-secret}"
mkdir -p "$RUN/mail/new" "$RUN/mail/cur" "$RUN/mail/tmp" "$RUN/sms"
exec 9>"$RUN/mail-sms.lock"; flock 9

running() { [ -f "$1" ] && kill -0 "$(cat "$1")" 2>/dev/null; }
wait_port() { for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.1; done; echo "port $1 not up" >&2; return 1; }

if ! running "$RUN/smtp.pid"; then
  setsid /usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$RUN/mail" \
    >"$RUN/smtp.log" 2>&1 9>&- < /dev/null & echo $! > "$RUN/smtp.pid"
  wait_port "$SMTP_PORT"
fi
if ! running "$RUN/sms.pid"; then
  setsid /usr/bin/python3 "$ROOT/stubs/SmsGateway/sms_gateway.py" "$SMS_PORT" "$SMS_USER" "$SMS_PASSWORD" \
    "$RUN/sms/messages.txt" >"$RUN/sms.log" 2>&1 9>&- < /dev/null & echo $! > "$RUN/sms.pid"
  wait_port "$SMS_PORT"
fi
echo "SMTP stand-in 127.0.0.1:$SMTP_PORT (mail in $RUN/mail/new), SMS gateway stand-in 127.0.0.1:$SMS_PORT (messages in $RUN/sms/messages.txt)"
