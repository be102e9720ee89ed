#!/usr/bin/env python3
"""Stand-in for the update site (updates.example) that the updater downloads from.

Usage: python3 stubs/update-server.py PORT SITE_DIR [USER:PASSWORD]

Serves the files under SITE_DIR on 127.0.0.1:PORT. The updater reaches it as its HTTP proxy
(http_proxy=http://127.0.0.1:PORT), so the path is taken from the absolute URL of the request
line. Empty path segments collapse, nothing outside SITE_DIR is served, a folder serves its
index.html and a missing file is 404. Given USER:PASSWORD, every file but an index.html needs
those Basic credentials.
"""
import base64
import os
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import unquote, urlsplit


class Handler(BaseHTTPRequestHandler):
    def do_GET(self):
        parts = [p for p in unquote(urlsplit(self.path).path).split("/") if p]
        if any(p in (".", "..") for p in parts):
            return self.send_error(404)
        file = os.path.join(self.server.site, *parts)
        if os.path.isdir(file):
            file = os.path.join(file, "index.html")
        if not os.path.isfile(file):
            return self.send_error(404)
        if self.server.auth and os.path.basename(file) != "index.html":
            if self.headers.get("Authorization") != self.server.auth:
                self.send_response(401)
                self.send_header("WWW-Authenticate", 'Basic realm="update"')
                self.send_header("Content-Length", "0")
                return self.end_headers()
        with open(file, "rb") as f:
            body = f.read()
        self.send_response(200)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


def main():
    server = ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler)
    server.site = os.path.realpath(sys.argv[2])
    server.auth = None
    if len(sys.argv) > 3:
        server.auth = "Basic " + base64.b64encode(sys.argv[3].encode()).decode()
    server.serve_forever()


if __name__ == "__main__":
    main()
