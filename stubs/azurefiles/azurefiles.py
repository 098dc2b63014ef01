#!/usr/bin/env python3
"""Azure Files stand-in: the File service REST calls that Microsoft.Azure.Storage.File 11.2.3 and
DataMovement 2.0.4 make for the Unzipper and Digitiser uploads (share, directory and file create, put
range, properties, get), stored into a local folder: <root>/<share>/<path>. Path-style
URLs: http://127.0.0.1:10004/<account>/<share>/<path>. Requests are not signature-checked.

    python3 azurefiles.py ROOT [PORT]
"""
import email.utils, hashlib, os, sys, time, urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

ROOT = os.path.abspath(sys.argv[1] if len(sys.argv) > 1 else "azurefiles")
PORT = int(sys.argv[2]) if len(sys.argv) > 2 else 10004
PROPS = {}  # local path -> {header: value} for content properties set by clients
KEPT = ("content-type", "content-encoding", "content-language", "content-disposition", "cache-control", "content-md5")


class Handler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def parse(self):
        url = urllib.parse.urlsplit(self.path)
        self.query = {k: v[0] for k, v in urllib.parse.parse_qs(url.query, keep_blank_values=True).items()}
        parts = [p for p in urllib.parse.unquote(url.path).replace("\\", "/").split("/") if p][1:]  # drop account
        if any(p in (".", "..") for p in parts):
            return self.error(400, "InvalidResourceName")
        self.share = parts[0] if parts else ""
        self.local = os.path.join(ROOT, *parts) if parts else ROOT
        self.body = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        return True

    def reply(self, status, headers=None, body=b""):
        self.send_response(status)
        h = {"x-ms-version": self.headers.get("x-ms-version", "2019-07-07"),
             "x-ms-request-id": hashlib.md5(os.urandom(8)).hexdigest(), "Content-Length": str(len(body))}
        h.update(headers or {})
        for k, v in h.items():
            self.send_header(k, v)
        self.end_headers()
        if self.command != "HEAD":
            self.wfile.write(body)
        return False

    def error(self, status, code):
        body = ('<?xml version="1.0" encoding="utf-8"?><Error><Code>%s</Code><Message>%s</Message></Error>'
                % (code, code)).encode()
        return self.reply(status, {"x-ms-error-code": code, "Content-Type": "application/xml"}, body)

    def stamp(self, path):
        st = os.stat(path)
        t = time.strftime("%Y-%m-%dT%H:%M:%S.0000000Z", time.gmtime(st.st_mtime))
        h = {"ETag": '"0x%X"' % st.st_mtime_ns, "Last-Modified": email.utils.formatdate(st.st_mtime, usegmt=True),
             "x-ms-file-creation-time": t, "x-ms-file-last-write-time": t, "x-ms-file-change-time": t,
             "x-ms-file-attributes": "Directory" if os.path.isdir(path) else "Archive",
             "x-ms-file-permission-key": "0", "x-ms-file-id": str(st.st_ino), "x-ms-file-parent-id": "0"}
        h.update(PROPS.get(path, {}))
        return h

    def keep(self, path):
        props = PROPS.setdefault(path, {})
        for k, v in self.headers.items():
            k = k.lower()
            if k.startswith("x-ms-content-") and k[5:] in KEPT:
                props[k[5:]] = v

    def parent_ok(self):
        return os.path.isdir(os.path.dirname(self.local)) and os.path.isdir(os.path.join(ROOT, self.share))

    def do_PUT(self):
        if not self.parse():
            return
        restype, comp = self.query.get("restype"), self.query.get("comp")
        if restype == "share" and comp is None:
            if os.path.isdir(self.local):
                return self.error(409, "ShareAlreadyExists")
            os.makedirs(self.local)
            return self.reply(201, self.stamp(self.local))
        if restype == "directory" and comp is None:
            if os.path.exists(self.local):
                return self.error(409, "ResourceAlreadyExists")
            if not self.parent_ok():
                return self.error(404, "ParentNotFound")
            os.mkdir(self.local)
            return self.reply(201, self.stamp(self.local))
        if os.path.isdir(self.local) or not self.parent_ok():
            return self.error(404, "ParentNotFound") if not self.parent_ok() else self.error(409, "ResourceTypeMismatch")
        if comp == "range":
            if not os.path.isfile(self.local):
                return self.error(404, "ResourceNotFound")
            first, last = map(int, (self.headers.get("x-ms-range") or self.headers["Range"]).split("=")[1].split("-"))
            with open(self.local, "r+b") as f:
                f.seek(first)
                f.write(self.body if self.headers.get("x-ms-write") != "clear" else b"\0" * (last - first + 1))
            return self.reply(201, self.stamp(self.local))
        if comp == "properties":
            if not os.path.isfile(self.local):
                return self.error(404, "ResourceNotFound")
            if self.headers.get("x-ms-content-length"):
                with open(self.local, "r+b") as f:
                    f.truncate(int(self.headers["x-ms-content-length"]))
            self.keep(self.local)
            return self.reply(200, self.stamp(self.local))
        # Create File: an empty file of x-ms-content-length bytes, replacing one already there.
        with open(self.local, "wb") as f:
            f.truncate(int(self.headers.get("x-ms-content-length") or 0))
        PROPS.pop(self.local, None)
        self.keep(self.local)
        return self.reply(201, self.stamp(self.local))

    def do_HEAD(self):
        self.do_GET()

    def do_GET(self):
        if not self.parse():
            return
        if not os.path.isfile(self.local):
            return self.error(404, "ResourceNotFound")
        size = os.path.getsize(self.local)
        first, last, status = 0, size - 1, 200
        wanted = self.headers.get("x-ms-range") or self.headers.get("Range")
        if wanted and size:
            a, b = wanted.split("=")[1].split("-")
            first, last, status = int(a), min(int(b or size - 1), size - 1), 206
        with open(self.local, "rb") as f:
            f.seek(first)
            body = f.read(max(0, last - first + 1)) if self.command == "GET" else b""
        h = dict(self.stamp(self.local), **{"x-ms-type": "File", "Content-Type": PROPS.get(self.local, {}).get(
            "content-type", "application/octet-stream"), "Accept-Ranges": "bytes"})
        if status == 206:
            h["Content-Range"] = "bytes %d-%d/%d" % (first, last, size)
        h["Content-Length"] = str(last - first + 1)  # HEAD: the length a GET would send
        return self.reply(status, h, body)

    def log_message(self, fmt, *args):
        sys.stderr.write("%s %s\n" % (self.log_date_time_string(), fmt % args))


if __name__ == "__main__":
    os.makedirs(ROOT, exist_ok=True)
    ThreadingHTTPServer(("127.0.0.1", PORT), Handler).serve_forever()
