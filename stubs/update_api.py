#!/usr/bin/env python3
"""Stand-in for the update API at api.updates.example, which can't be had here: a small working server.

Usage (as root): python3 stubs/update_api.py PACKAGES_DIR

It makes a self-signed certificate for api.updates.example with openssl (kept beside this file, never
committed), has Mono trust it beside the system's own (cert-sync), maps api.updates.example to
127.0.0.1 in /etc/hosts, then serves over HTTPS on 127.0.0.1:443:
  GET /serviceagent/update  {"winx64": {...}, "winx32": {...}}, both naming the newest *.msi in
                            PACKAGES_DIR: version from its file name (Name-1.2.3.msi), size and
                            SHA-256 read from its bytes on each request, url pointing back here
  GET /<package>.msi        the package itself
"""
import hashlib
import http.server
import json
import os
import re
import ssl
import subprocess
import sys
import tempfile

HOST = "api.updates.example"
HERE = os.path.dirname(os.path.abspath(__file__))
CERT = os.path.join(HERE, HOST + ".crt")
KEY = os.path.join(HERE, HOST + ".key")
VERSION = re.compile(r"(\d+(?:\.\d+){1,3})\.msi$")


def newest_package(folder):
    found = [(tuple(int(p) for p in m.group(1).split(".")), m.group(1), name)
             for name in os.listdir(folder) for m in [VERSION.search(name)] if m]
    return max(found) if found else None


class Handler(http.server.BaseHTTPRequestHandler):
    def do_GET(self):
        folder = self.server.folder
        if self.path == "/serviceagent/update":
            answer = {}
            package = newest_package(folder)
            if package:
                with open(os.path.join(folder, package[2]), "rb") as f:
                    data = f.read()
                entry = {"version": package[1], "url": "https://%s/%s" % (self.headers["Host"], package[2]),
                         "size": len(data), "sha256": hashlib.sha256(data).hexdigest()}
                answer = {"winx64": entry, "winx32": entry}
            self.send_body(json.dumps(answer).encode(), "application/json")
        elif os.path.isfile(os.path.join(folder, os.path.basename(self.path))):
            with open(os.path.join(folder, os.path.basename(self.path)), "rb") as f:
                self.send_body(f.read(), "application/x-msi")
        else:
            self.send_error(404)

    def send_body(self, body, content_type):
        self.send_response(200)
        self.send_header("Content-Type", content_type)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


def main():
    if len(sys.argv) != 2:
        sys.exit("usage: update_api.py PACKAGES_DIR")
    if not os.path.exists(CERT):
        subprocess.run(["openssl", "req", "-x509", "-newkey", "rsa:2048", "-nodes", "-days", "365",
                        "-subj", "/CN=" + HOST, "-addext", "subjectAltName=DNS:" + HOST,
                        "-keyout", KEY, "-out", CERT], check=True, stderr=subprocess.DEVNULL)
    # Mono's store keeps the certificates of earlier starts, which share the name: drop them first.
    # cert-sync drops from it what the file it is given lacks: give it the system's too
    for store in ("/usr/share/.mono/certs/Trust", "/usr/share/.mono/new-certs/Trust"):
        for name in os.listdir(store) if os.path.isdir(store) else []:
            with open(os.path.join(store, name), "rb") as f:
                stale = HOST.encode() in f.read()
            if stale:
                os.remove(os.path.join(store, name))
    with tempfile.NamedTemporaryFile("w", suffix=".crt") as bundle:
        for name in ("/etc/ssl/certs/ca-certificates.crt", CERT):
            if os.path.exists(name):
                with open(name) as f:
                    bundle.write(f.read())
        bundle.flush()
        subprocess.run(["cert-sync", "--quiet", bundle.name], check=True)
    with open("/etc/hosts") as f:
        mapped = re.search(r"^\s*127\.0\.0\.1\s.*\b%s\b" % re.escape(HOST), f.read(), re.M)
    if not mapped:
        with open("/etc/hosts", "a") as f:
            f.write("127.0.0.1 %s\n" % HOST)
    server = http.server.ThreadingHTTPServer(("127.0.0.1", 443), Handler)
    server.folder = sys.argv[1]
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.load_cert_chain(CERT, KEY)
    server.socket = context.wrap_socket(server.socket, server_side=True)
    print("update API stand-in: https://%s/serviceagent/update from %s" % (HOST, sys.argv[1]), flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
