#!/usr/bin/env python3
"""Stand-in for the SMS provider that Sms.Send calls over HTTP: a small server on 127.0.0.1.

Usage: python3 sms_provider.py PORT MESSAGES_FILE
Each GET that carries phone, text, login and vdigest, none of them empty, is recorded as one tab-separated line in
MESSAGES_FILE and answered "OK"; a request that lacks one of them is answered with an error text.
"""
import sys
from http.server import BaseHTTPRequestHandler, HTTPServer
from urllib.parse import parse_qs, urlsplit

FIELDS = ("phone", "text", "login", "vdigest")


class SmsHandler(BaseHTTPRequestHandler):
    def do_GET(self):
        query = parse_qs(urlsplit(self.path).query)
        missing = [name for name in FIELDS if name not in query]
        if missing:
            answer = "ERROR missing " + ",".join(missing)
        else:
            with open(sys.argv[2], "a", encoding="utf-8") as messages:
                messages.write("\t".join(query[name][0] for name in FIELDS) + "\n")
            answer = "OK"
        body = answer.encode("utf-8")
        self.send_response(200)
        self.send_header("Content-Type", "text/plain")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


if __name__ == "__main__":
    HTTPServer(("127.0.0.1", int(sys.argv[1])), SmsHandler).serve_forever()
