#!/usr/bin/env bash
# Azurite (Azure Storage emulator, from the npm registry), blob service only, on 127.0.0.1:10000
# for the Unzipper PointCloudsUploader. Account devstoreaccount1 with Azurite's well-known key.
# Its data: /var/tmp/backend/azurite. May be run again: what already runs is left alone.
set -euo pipefail
root=/var/tmp/backend/azurite

answers() { timeout 3 bash -c 'exec 3<>/dev/tcp/127.0.0.1/10000' 2>/dev/null; }
if answers; then echo "azurite: already answering on 127.0.0.1:10000"; exit 0; fi

command -v azurite-blob >/dev/null || npm install -g --no-fund --no-audit azurite@3.35.0 >/dev/null
mkdir -p "$root"
nohup azurite-blob --blobHost 127.0.0.1 --blobPort 10000 --location "$root" --skipApiVersionCheck --loose \
  >>"$root/azurite.log" 2>&1 </dev/null &
for _ in $(seq 100); do answers && { echo "azurite: answering on 127.0.0.1:10000"; exit 0; }; sleep 0.2; done
echo "azurite: did not start, see $root/azurite.log" >&2
exit 1
