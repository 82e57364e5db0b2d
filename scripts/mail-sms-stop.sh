#!/usr/bin/env bash
# Stops the SMTP and SMS gateway stand-ins that scripts/mail-sms-start.sh started.
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
for p in "$ROOT/.run/smtp.pid" "$ROOT/.run/sms.pid"; do
  if [ -f "$p" ]; then kill "$(cat "$p")" 2>/dev/null || true; rm -f "$p"; fi
done
