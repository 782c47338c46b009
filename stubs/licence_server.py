#!/usr/bin/env python3
# Stand-in for LicenseGate's licence server: on 127.0.0.1 (port 8090 unless given) it answers
# every request, check.php and etsy_order.php alike, with a refusal: ok false and a message.
import json
import sys
from http.server import BaseHTTPRequestHandler, HTTPServer
from urllib.parse import urlsplit


class Refuse(BaseHTTPRequestHandler):
    def do_GET(self):
        script = urlsplit(self.path).path.rsplit("/", 1)[-1]
        body = json.dumps({"ok": False, "message": script + " refused: this licence server stand-in accepts no activation."}).encode()
        self.send_response(200)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    do_POST = do_GET


HTTPServer(("127.0.0.1", int(sys.argv[1]) if len(sys.argv) > 1 else 8090), Refuse).serve_forever()
