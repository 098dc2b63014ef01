#!/usr/bin/env python3
"""Stand-in for the CARTO SQL API and Batch API (CARTO itself cannot be had here).

Serves, on 127.0.0.1:8101, what Carto.CartoHandler calls:
  GET/POST /api/v2/sql            q, api_key      -> {"rows", "time", "fields", "total_rows"}
  POST     /api/v2/sql/job        {"query": ...}  -> the new job (runs in the background, after the jobs before it)
  GET      /api/v2/sql/job/<id>                   -> the job and its status
The SQL runs for real, through psql, in the local PostgreSQL database of its own (carto, see
carto.sql). Settings: CARTO_API_KEY, CARTO_PORT, PGHOST, PGDATABASE, PGUSER, PGPASSWORD.
"""
import json
import os
import queue
import re
import subprocess
import threading
import time
import uuid
from datetime import datetime, timezone
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlparse

API_KEY = os.environ.get("CARTO_API_KEY", "backend-local")
PORT = int(os.environ.get("CARTO_PORT", "8101"))
PSQL_ENV = dict(os.environ, PGHOST=os.environ.get("PGHOST", "127.0.0.1"), PGDATABASE=os.environ.get("PGDATABASE", "carto"),
                PGUSER=os.environ.get("PGUSER", "carto"), PGPASSWORD=os.environ.get("PGPASSWORD", "carto"))
JOBS = {}
PENDING = queue.Queue()  # one worker runs the jobs in the order they came, as CARTO queues a user's jobs
ROW_QUERY = re.compile(r"^\s*(select|with|values|table)\b|\breturning\b", re.I | re.S)


def psql(script):
    """Runs the script, stopping at the first error; returns stdout or raises with the error."""
    done = subprocess.run(["psql", "-X", "-q", "-At", "-v", "ON_ERROR_STOP=1"], input=script, env=PSQL_ENV,
                          capture_output=True, text=True)
    if done.returncode != 0:
        raise ValueError(re.sub(r"^psql:<stdin>:\d+: ", "", done.stderr.strip()))
    return done.stdout


def run_sql(q):
    """The rows and their count for a query (or a statement with RETURNING), else no rows and
    the count of rows the (last) statement changed."""
    q = q.strip().rstrip(";")
    if ROW_QUERY.search(q):
        rows = json.loads(psql("with t as (%s) select coalesce(json_agg(t), '[]') from t;\n" % q))
        return rows, len(rows)
    count = psql("\\o /dev/null\n%s;\n\\o\n\\echo :ROW_COUNT\n" % q).split()
    return [], int(count[-1]) if count else 0


def fields_of(rows):
    kinds = {bool: "boolean", int: "number", float: "number", str: "string"}
    return {name: {"type": kinds.get(type(value), "string")} for name, value in (rows[0].items() if rows else [])}


def now():
    return datetime.now(timezone.utc).isoformat()


def run_job(job):
    job.update(status="running", updated_at=now())
    queries = job["query"] if isinstance(job["query"], list) else [job["query"]]
    try:
        for q in queries:
            run_sql(q)
        job.update(status="done", updated_at=now())
    except ValueError as error:
        job.update(status="failed", failed_reason=str(error), updated_at=now())


def run_jobs():
    while True:
        run_job(PENDING.get())


class Handler(BaseHTTPRequestHandler):
    def answer(self, code, body):
        data = json.dumps(body, default=str).encode()
        self.send_response(code)
        self.send_header("Content-Type", "application/json; charset=utf-8")
        self.send_header("Content-Length", str(len(data)))
        # Each connection ends after its reply (HTTP/1.0); saying so keeps a client from sending its
        # next request on it.
        self.send_header("Connection", "close")
        self.end_headers()
        self.wfile.write(data)

    def params(self):
        url = urlparse(self.path)
        params = {k: v[0] for k, v in parse_qs(url.query).items()}
        length = int(self.headers.get("Content-Length") or 0)
        body = self.rfile.read(length).decode() if length else ""
        if body and "json" in (self.headers.get("Content-Type") or ""):
            params.update(json.loads(body))
        elif body:
            params.update({k: v[0] for k, v in parse_qs(body).items()})
        return url.path.rstrip("/"), params

    def handle_request(self):
        path, params = self.params()
        if params.get("api_key") != API_KEY:
            return self.answer(401, {"error": ["permission denied: wrong api_key"]})
        if path == "/api/v2/sql":
            started = time.time()
            try:
                rows, total = run_sql(params.get("q", ""))
            except ValueError as error:
                return self.answer(400, {"error": [str(error)]})
            return self.answer(200, {"rows": rows, "time": time.time() - started, "fields": fields_of(rows), "total_rows": total})
        if path == "/api/v2/sql/job" and self.command == "POST":
            job = {"job_id": str(uuid.uuid4()), "user": "backend", "status": "pending", "query": params.get("query"),
                   "created_at": now(), "updated_at": now()}
            JOBS[job["job_id"]] = job
            PENDING.put(job)
            return self.answer(201, job)
        if path.startswith("/api/v2/sql/job/") and path[16:] in JOBS:
            return self.answer(200, JOBS[path[16:]])
        return self.answer(404, {"error": ["not found: " + path]})

    do_GET = do_POST = handle_request


if __name__ == "__main__":
    threading.Thread(target=run_jobs, daemon=True).start()
    ThreadingHTTPServer(("127.0.0.1", PORT), Handler).serve_forever()
