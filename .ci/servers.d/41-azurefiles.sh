#!/usr/bin/env bash
# Azure Files stand-in (stubs/azurefiles/azurefiles.py, Python 3 stdlib) on 127.0.0.1:10004 for the
# Unzipper uploads. Shares are the folders of /var/tmp/backend/azurefiles (the tasks' -pc folders
# live there too, as on the mounted share). May be run again: what already runs is left alone.
set -euo pipefail
cd "$(dirname "$0")/../.."
root=/var/tmp/backend/azurefiles

answers() { timeout 3 bash -c 'exec 3<>/dev/tcp/127.0.0.1/10004' 2>/dev/null; }
if answers; then echo "azurefiles: already answering on 127.0.0.1:10004"; exit 0; fi

mkdir -p "$root" /var/tmp/backend/logs
nohup python3 stubs/azurefiles/azurefiles.py "$root" 10004 >>/var/tmp/backend/logs/azurefiles.log 2>&1 </dev/null &
for _ in $(seq 50); do answers && { echo "azurefiles: answering on 127.0.0.1:10004"; exit 0; }; sleep 0.2; done
echo "azurefiles: did not start, see /var/tmp/backend/logs/azurefiles.log" >&2
exit 1
