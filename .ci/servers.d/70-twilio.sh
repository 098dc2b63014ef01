#!/usr/bin/env bash
# Twilio REST API stand-in (stubs/twilio) for Messaging's SendWhatsappMessage: Python 3 on
# 127.0.0.1:8102, keeping each message as JSON in /var/tmp/backend/twilio/messages.
# May be run again: what already runs is left alone.
set -euo pipefail
cd "$(dirname "$0")/../.."
port=8102 folder=/var/tmp/backend/twilio/messages

answers() { timeout 3 bash -c "exec 3<>/dev/tcp/127.0.0.1/$port" 2>/dev/null; }
if answers; then echo "twilio: already answering on 127.0.0.1:$port"; exit 0; fi

mkdir -p "$folder"
nohup python3 stubs/twilio/twilio_standin.py "$port" "$folder" >/var/log/twilio-standin.log 2>&1 &
for _ in $(seq 1 30); do answers && { echo "twilio: stand-in answering on 127.0.0.1:$port, messages in $folder"; exit 0; }; sleep 1; done
echo "twilio: stand-in did not answer on 127.0.0.1:$port" >&2; exit 1
