#!/usr/bin/env python3
"""Stand-in for the portal, the integration server and the file store that the GarveTix tasks
and FileHandler call over HTTP (none of them can be had here). Listens on 127.0.0.1:8103 and keeps
everything in one folder (argument 1, default /var/tmp/backend/portal):

  features/*.json   the features it holds: one feature or a list of them a file, dropped there by
                    a person or a test, or sent with POST /features (a feature or a list)
  store/<company>/  every uploaded file, served back by GET /store/<company>/<name>
  assignments.jsonl one line per job assignment asked for

Calls answered (paths without regard to case):
  /api/getdata?company&featclass&startdate   features of that company (and feature class, when
      given) modified after startdate ("dd/MMM/yyyy HH:mm:ss.fffffff"), oldest first, as
      {"jsonData": "<JSON list>"}; "" when there are none; text as it is, in UTF-8
  /tracker/uploadfile          form fields company, fileName, file (Base64)
  /tracker/uploadjflfile       form fields filename, file (Base64)
  .../tracker/saveuploadedfile a multipart file part
  .../tracker/ixvetorschedassigntasktordavel?sTaskName&sFieldUser&sfiles&sSpecifiedCompany...
Uploads and assignments answer {"success": true}.
"""
import base64
import datetime
import email.parser
import email.policy
import json
import os
import sys
import time
import urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

ROOT = os.path.abspath(sys.argv[1] if len(sys.argv) > 1 else "/var/tmp/backend/portal")
FEATURES = os.path.join(ROOT, "features")
STORE = os.path.join(ROOT, "store")


def ticks(text, fmt):
    """A date as (whole seconds, 100 ns units) so seven-digit fractions compare exactly."""
    whole, _, fraction = text.strip().partition(".")
    return datetime.datetime.strptime(whole, fmt), int((fraction + "0000000")[:7])


def features():
    found = []
    for name in sorted(os.listdir(FEATURES)):
        if name.lower().endswith(".json"):
            with open(os.path.join(FEATURES, name), encoding="utf-8-sig") as f:
                held = json.load(f)
            found.extend(held if isinstance(held, list) else [held])
    return found


def safe(name):
    return os.path.basename(name.replace("\\", "/")) or "upload"


def keep(company, name, data):
    folder = os.path.join(STORE, safe(company or "shared"))
    os.makedirs(folder, exist_ok=True)
    with open(os.path.join(folder, safe(name)), "wb") as f:
        f.write(data)


class Handler(BaseHTTPRequestHandler):
    def reply(self, status, body, ctype="application/json; charset=utf-8"):
        data = body if isinstance(body, bytes) else body.encode()
        self.send_response(status)
        self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(data)))
        # Each connection ends after its reply (HTTP/1.0); saying so keeps a client from sending its
        # next request on it.
        self.send_header("Connection", "close")
        self.end_headers()
        self.wfile.write(data)

    def form(self):
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        ctype = self.headers.get("Content-Type", "")
        if ctype.startswith("multipart/"):
            message = email.parser.BytesParser(policy=email.policy.HTTP).parsebytes(
                b"Content-Type: " + ctype.encode() + b"\r\n\r\n" + body)
            fields, files = {}, {}
            for part in message.iter_parts():
                name = part.get_param("name", header="content-disposition")
                data = part.get_payload(decode=True) or b""
                if part.get_filename():
                    files[part.get_filename()] = data
                else:
                    fields[name] = data.decode("utf-8")
            return fields, files
        if ctype.startswith("application/json"):
            return json.loads(body.decode("utf-8-sig") or "null"), {}
        return {k: v[0] for k, v in urllib.parse.parse_qs(body.decode()).items()}, {}

    def do_GET(self):
        self.route(None)

    def do_POST(self):
        self.route(self.form())

    def route(self, posted):
        url = urllib.parse.urlsplit(self.path)
        path = url.path.lower().rstrip("/")
        query = {k.lower(): v[0] for k, v in urllib.parse.parse_qs(url.query, keep_blank_values=True).items()}
        fields, files = posted if posted else ({}, {})
        try:
            if path == "/api/getdata":
                since = ticks(query.get("startdate", ""), "%d/%b/%Y %H:%M:%S")
                rows = [f for f in features()
                        if str(f.get("company", "")).lower() == query.get("company", "").lower()
                        and (not query.get("featclass") or f.get("featclass") == query["featclass"])
                        and ticks(f["modified"], "%Y-%m-%dT%H:%M:%S") > since]
                rows.sort(key=lambda f: ticks(f["modified"], "%Y-%m-%dT%H:%M:%S"))
                return self.reply(200, json.dumps({"jsonData": json.dumps(rows, ensure_ascii=False) if rows else ""}, ensure_ascii=False))
            if path == "/features" and posted:
                os.makedirs(FEATURES, exist_ok=True)
                name = "%d-%d.json" % (time.time_ns(), os.getpid())
                with open(os.path.join(FEATURES, name), "w", encoding="utf-8") as f:
                    json.dump(fields, f)
                return self.reply(200, json.dumps({"success": True, "file": name}))
            if path == "/tracker/uploadfile" and posted:
                keep(fields.get("company"), fields["fileName"], base64.b64decode(fields["file"]))
                return self.reply(200, json.dumps({"success": True}))
            if path == "/tracker/uploadjflfile" and posted:
                keep(None, fields["filename"], base64.b64decode(fields["file"]))
                return self.reply(200, json.dumps({"success": True}))
            if path.endswith("/tracker/saveuploadedfile") and files:
                for name, data in files.items():
                    keep(None, name, data)
                return self.reply(200, json.dumps({"success": True}))
            if path.endswith("/tracker/ixvetorschedassigntasktordavel"):
                os.makedirs(ROOT, exist_ok=True)
                with open(os.path.join(ROOT, "assignments.jsonl"), "a", encoding="utf-8") as f:
                    f.write(json.dumps(query) + "\n")
                return self.reply(200, json.dumps({"success": True}))
            if path.startswith("/store/") and posted is None:
                file = os.path.join(STORE, *[safe(urllib.parse.unquote(p)) for p in url.path.split("/")[2:]])
                if os.path.isfile(file):
                    with open(file, "rb") as f:
                        return self.reply(200, f.read(), "application/octet-stream")
            return self.reply(404, json.dumps({"success": False, "error": "not found"}))
        except (KeyError, ValueError) as e:
            return self.reply(400, json.dumps({"success": False, "error": str(e)}))

    def log_message(self, fmt, *args):
        sys.stderr.write("portal: " + fmt % args + "\n")


if __name__ == "__main__":
    os.makedirs(FEATURES, exist_ok=True)
    os.makedirs(STORE, exist_ok=True)
    ThreadingHTTPServer(("127.0.0.1", 8103), Handler).serve_forever()
