#!/usr/bin/env python3
"""Stand-in for the services FuseCharts reaches over HTTP that can't be had here: the GreatSoft
web API (token and client lookup, over the client data file greatsoft.json), and the vendor's
endpoint document, update server (the newest release file in releases/) and support desk (each
ticket's fields and attachment names kept as a JSON file in TICKETS_DIR).

Usage: server.py PORT TICKETS_DIR  (listens on 127.0.0.1)
"""
import email.parser
import email.policy
import glob
import json
import os
import re
import secrets
import sys
import uuid
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit

HERE = os.path.dirname(os.path.abspath(__file__))
RELEASES = os.path.join(HERE, "releases")
TICKETS = sys.argv[2] if len(sys.argv) > 2 else os.path.join(HERE, "tickets")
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


def newest_release():
    """The (version, file name) of the newest FuseCharts-<version>.exe in releases/."""
    releases = []
    for path in glob.glob(os.path.join(RELEASES, "FuseCharts-*.exe")):
        name = os.path.basename(path)
        releases.append((tuple(int(n) for n in name[len("FuseCharts-"):-len(".exe")].split(".")), name))
    version, name = max(releases)
    return ".".join(map(str, version)), name


class Handler(BaseHTTPRequestHandler):
    def send(self, status, body=None, content_type="application/json"):
        data = body if isinstance(body, bytes) else json.dumps(body).encode() if body is not None else b""
        self.send_response(status)
        self.send_header("Content-Type", content_type)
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
        if url.path == "/support/api/v2/tickets":
            return self.lodge_ticket(body)
        self.send(404)

    def do_GET(self):
        url = urlsplit(self.path)
        query = {k: v[0] for k, v in parse_qs(url.query).items()}
        if url.path == "/Rest/Api/CRMLookup/ClientGenInfo":
            return self.client_lookup(query)
        base = f"http://{self.headers['Host']}"
        if url.path == "/endpoints":
            return self.send(200, {
                "fusecharts": {"current_version_url": f"{base}/version", "tutorial_video": f"{base}/tutorial"},
                "melnenia": {"support": {"base_url": f"{base}/support"}}})
        if url.path == "/version":
            version, name = newest_release()
            return self.send(200, {"version": version, "download": f"{base}/download/{name}"})
        if url.path.startswith("/download/"):
            path = os.path.join(RELEASES, os.path.basename(url.path))
            if os.path.isfile(path):
                with open(path, "rb") as f:
                    return self.send(200, f.read(), "application/octet-stream")
        if url.path == "/tutorial":
            return self.send(200, b"<html><body><h1>FuseCharts tutorial</h1></body></html>", "text/html")
        self.send(404)

    def lodge_ticket(self, body):
        if not self.headers.get("Authorization", "").startswith("Basic "):
            return self.send(401)
        message = email.parser.BytesParser(policy=email.policy.default).parsebytes(
            b"Content-Type: " + self.headers.get("Content-Type", "").encode() + b"\r\n\r\n" + body)
        if not message.is_multipart():
            return self.send(400)
        ticket = {"id": uuid.uuid4().hex, "attachments": []}
        for part in message.iter_parts():
            if part.get_filename():
                ticket["attachments"].append(part.get_filename())
            else:
                ticket[part.get_param("name", header="content-disposition")] = part.get_content()
        os.makedirs(TICKETS, exist_ok=True)
        with open(os.path.join(TICKETS, ticket["id"] + ".json"), "w", encoding="utf-8") as f:
            json.dump(ticket, f, indent=1)
        self.send(201, ticket)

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
