#!/usr/bin/env python3
# Stand-in for the web API that the service calls (the gateway maintenance part of it), for
# running and testing on this machine. It listens on 127.0.0.1 only.
#   python3 stubs/api.py PORT DATAFILE
# DATAFILE is JSON naming each known site and the recordings marked for deletion there:
#   {"site1": ["site1/a.rec"]}
# It is read again on every request, so a run can change it.
#   GET /api/gatewaymaintenance/apialive/SITE         200 for a known site, else 404
#   GET /api/gatewaymaintenance/recordedsessions/SITE [{"FileName": ...}, ...], else 404
import json
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer


class Handler(BaseHTTPRequestHandler):
    def do_GET(self):
        with open(sys.argv[2]) as f:
            sites = json.load(f)
        parts = self.path.strip("/").split("/")
        if len(parts) != 4 or parts[:2] != ["api", "gatewaymaintenance"] or parts[3] not in sites:
            self.send_error(404)
            return
        if parts[2] == "apialive":
            body = b""
        elif parts[2] == "recordedsessions":
            body = json.dumps([{"FileName": name} for name in sites[parts[3]]]).encode()
        else:
            self.send_error(404)
            return
        self.send_response(200)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
