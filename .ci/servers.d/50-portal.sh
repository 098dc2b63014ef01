#!/usr/bin/env bash
# Portal / integration server / file store stand-in (stubs/portal/portal.py, Python 3 stdlib) on
# 127.0.0.1:8103 for the GarveTix tasks and FileHandler. Its folder: /var/tmp/backend/portal
# (features/ it serves from getdata, store/ the uploads it keeps and serves, assignments.jsonl).
# May be run again: what already runs is left alone.
set -euo pipefail
cd "$(dirname "$0")/../.."
root=/var/tmp/backend/portal

answers() { timeout 3 bash -c 'exec 3<>/dev/tcp/127.0.0.1/8103' 2>/dev/null; }
if answers; then echo "portal: already answering on 127.0.0.1:8103"; exit 0; fi

mkdir -p "$root"
nohup python3 stubs/portal/portal.py "$root" >>"$root/portal.log" 2>&1 </dev/null &
for _ in $(seq 50); do answers && { echo "portal: answering on 127.0.0.1:8103"; exit 0; }; sleep 0.2; done
echo "portal: did not start, see $root/portal.log" >&2
exit 1
