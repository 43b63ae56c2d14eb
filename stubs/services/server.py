#!/usr/bin/env python3
"""Stand-in for the services FuseCharts reaches over HTTP that can't be had here: the GreatSoft
web API (token and client lookup, over the client data file greatsoft.json).

Usage: server.py PORT  (listens on 127.0.0.1)
"""
import json
import os
import re
import secrets
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit

HERE = os.path.dirname(os.path.abspath(__file__))
with open(os.path.join(HERE, "greatsoft.json"), encoding="utf-8") as f:
    GREATSOFT = json.load(f)
TOKENS = set()
CONSTRAINT = re.compile(r"\s*(\w+) eq '((?:[^']|'')*)'\s*(?:and|$)")


def parse_filter(text):
    """'Col eq ''v''' terms joined by 'and' into (column, value) pairs."""
    pairs, pos = [], 0
    while pos < len(text):
        match = CONSTRAINT.match(text, pos)
        if not match:
            raise ValueError(text)
        pairs.append((match.group(1), match.group(2).replace("''", "'")))
        pos = match.end()
    return pairs


class Handler(BaseHTTPRequestHandler):
    def send(self, status, body=None):
        data = json.dumps(body).encode() if body is not None else b""
        self.send_response(status)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_POST(self):
        url = urlsplit(self.path)
        length = int(self.headers.get("Content-Length") or 0)
        body = self.rfile.read(length)
        if url.path == "/Rest/Api/Token":
            form = {k: v[0] for k, v in parse_qs(body.decode()).items()}
            if (form.get("grant_type") != "client_credentials"
                    or form.get("client_id") != GREATSOFT["client_id"]
                    or form.get("client_secret") != GREATSOFT["client_secret"]):
                return self.send(401, {"error": "invalid_client"})
            token = secrets.token_hex(16)
            TOKENS.add(token)
            return self.send(200, {"access_token": token, "token_type": "bearer"})
        self.send(404)

    def do_GET(self):
        url = urlsplit(self.path)
        query = {k: v[0] for k, v in parse_qs(url.query).items()}
        if url.path == "/Rest/Api/CRMLookup/ClientGenInfo":
            return self.client_lookup(query)
        self.send(404)

    def client_lookup(self, query):
        auth = self.headers.get("Authorization", "")
        if not auth.startswith("Bearer ") or auth[7:] not in TOKENS:
            return self.send(401)
        try:
            constraints = parse_filter(query.get("$filter", ""))
            skip = int(query.get("$skip", "0"))
        except ValueError:
            return self.send(400)
        rows = [r for r in GREATSOFT["clients"] if all(r.get(c) == v for c, v in constraints)]
        page = rows[skip:skip + GREATSOFT["page_size"]]
        if "$select" in query:
            columns = query["$select"].split(",")
            if any(c not in GREATSOFT["clients"][0] for c in columns):
                return self.send(400)
            page = [{c: r[c] for c in columns} for r in page]
        self.send(200, page)

    def log_message(self, *args):
        pass


if __name__ == "__main__":
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
