#!/usr/bin/env bash
# The CARTO stand-in (stubs/carto/carto_standin.py) on 127.0.0.1:8101, running its SQL in the local
# PostgreSQL database "carto" (made by 20-postgres.sh) that holds stubs/carto/carto.sql. May be run again.
set -euo pipefail
cd "$(dirname "$0")/../.."
PGOPTIONS="-c client_min_messages=warning" PGPASSWORD=carto psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U carto -d carto -f stubs/carto/carto.sql
answers() { python3 -c 'import urllib.request; urllib.request.urlopen("http://127.0.0.1:8101/api/v2/sql?q=select+1&api_key=backend-local", timeout=5)' 2>/dev/null; }
if ! answers; then
  mkdir -p /var/tmp/backend/logs
  nohup python3 stubs/carto/carto_standin.py >>/var/tmp/backend/logs/carto-standin.log 2>&1 &
  for i in $(seq 1 30); do answers && break; sleep 1; done
fi
answers && echo "CARTO stand-in ready on 127.0.0.1:8101"
