#!/usr/bin/env python3
"""Twilio REST API stand-in (not Twilio): takes the Messages call the Twilio client library makes,
POST /2010-04-01/Accounts/{AccountSid}/Messages.json, and keeps each message as a JSON file {sid}.json
in a folder; a To that holds no phone number (E.164, with or without whatsapp:) is refused, as Twilio does. Listens on 127.0.0.1; the TwilioApiUrl setting points the client here.
Usage: twilio_standin.py [port] [folder]   (defaults 8102, /var/tmp/backend/twilio/messages)"""
import base64, json, os, re, sys, uuid
from datetime import datetime, timezone
from email.utils import format_datetime
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs

PORT = int(sys.argv[1]) if len(sys.argv) > 1 else 8102
FOLDER = sys.argv[2] if len(sys.argv) > 2 else "/var/tmp/backend/twilio/messages"
MESSAGES = re.compile(r"^/2010-04-01/Accounts/(AC\w+)/Messages\.json$")


class Handler(BaseHTTPRequestHandler):
    def reply(self, status, body):
        data = json.dumps(body).encode()
        self.send_response(status)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(data)))
        # Each connection ends after its reply (HTTP/1.0); saying so keeps a client from sending its
        # next request on it.
        self.send_header("Connection", "close")
        self.end_headers()
        self.wfile.write(data)

    def error(self, status, code, message):
        self.reply(status, {"code": code, "message": message, "status": status})

    def do_POST(self):
        match = MESSAGES.match(self.path.split("?")[0])
        if not match:
            return self.error(404, 20404, "The requested resource was not found")
        account = match.group(1)
        auth = self.headers.get("Authorization", "")
        user = base64.b64decode(auth[6:]).decode().split(":")[0] if auth.startswith("Basic ") else ""
        if user != account:
            return self.error(401, 20003, "Authenticate")
        form = parse_qs(self.rfile.read(int(self.headers.get("Content-Length", 0))).decode())
        to, sender, body = (form.get(k, [""])[0] for k in ("To", "From", "Body"))
        if not to:
            return self.error(400, 21604, "A 'To' phone number is required.")
        if not re.match(r"^(whatsapp:)?\+?[1-9]\d{1,14}$", to):
            return self.error(400, 21211, "Invalid 'To' Phone Number: %s" % to)
        if not sender:
            return self.error(400, 21603, "A 'From' phone number is required.")
        if not body and "MediaUrl" not in form:
            return self.error(400, 21602, "Message body is required.")
        sid = "SM" + uuid.uuid4().hex
        message = {"sid": sid, "account_sid": account, "to": to, "from": sender, "body": body,
                   "status": "queued", "direction": "outbound-api", "num_segments": "1",
                   "api_version": "2010-04-01", "date_created": format_datetime(datetime.now(timezone.utc)),
                   "uri": "/2010-04-01/Accounts/%s/Messages/%s.json" % (account, sid)}
        os.makedirs(FOLDER, exist_ok=True)
        with open(os.path.join(FOLDER, sid + ".json"), "w") as f:
            json.dump(message, f)
        self.reply(201, message)


ThreadingHTTPServer(("127.0.0.1", PORT), Handler).serve_forever()
