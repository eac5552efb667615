#!/usr/bin/python3
# Stand-in for the cloud service (app.datacloud.example: /_master/ user_login, /_sync/ sync_all and
# file_download) and the update service (app.updates.example/_updates/), which can't be had.
# One HTTPS server on 127.0.0.1:443 for both names, routed by path. Users and databases come from
# the seed file (env SEED); the sync data logic is SyncStore in cloud_sync.py.
# Env: SEED, STUB_STATE (certs in it, updates/ holds the offered zips), PORT (443).
import json, os, ssl, sys, urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

HERE = os.path.dirname(os.path.abspath(__file__))
STATE = os.environ.get("STUB_STATE", "/tmp/nios-stubs")
SEED = json.load(open(os.environ.get("SEED", os.path.join(HERE, "seed.json")), encoding="utf-8"))
sys.path.insert(0, HERE)
from cloud_sync import SyncStore
STORE = SyncStore(SEED)


def user_by(key, value):
    for u in SEED["users"]:
        if value and str(u.get(key)) == value:
            return u
    return None


def user_login(q):
    if "token" in q:
        user = user_by("token", q["token"])
        if user is None:
            return {"error": True, "error_message": "Invalid token"}
    else:
        email = q.get("email", "").lower()
        user = next((u for u in SEED["users"] if u["email"].lower() == email), None)
        if user is None:
            return {"error": True, "error_message": "User not found"}
        if user["password"] != q.get("password"):
            return {"error": True, "error_message": "Wrong password"}
    dbs = []
    for d in SEED["databases"]:
        if user["id"] == d["owner"] or user["id"] in d.get("users", []):
            owner = user_by("id", str(d["owner"])) or {}
            dbs.append({"name": d["name"], "label": d["label"], "seed": d["seed"],
                        "owner": {"id": d["owner"], "email": owner.get("email", "")}})
    u = {k: user[k] for k in ("email", "token", "password", "id")}
    return {"error": False, "user": u, "db": dbs}


class Handler(BaseHTTPRequestHandler):
    def answer(self, code, data, ctype="application/json"):
        if not isinstance(data, bytes):
            data = json.dumps(data).encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_GET(self):
        self.route(b"")

    def do_POST(self):
        self.route(self.rfile.read(int(self.headers.get("Content-Length") or 0)))

    def route(self, body):
        url = urllib.parse.urlsplit(self.path)
        q = {k: v[0] for k, v in urllib.parse.parse_qs(url.query, keep_blank_values=True).items()}
        action = q.get("action")
        if url.path.startswith("/_master/") and action == "user_login":
            return self.answer(200, user_login(q))
        if url.path.startswith("/_sync/") and action in ("sync_all", "file_download"):
            user = user_by("token", q.get("token", ""))
            if action == "sync_all":
                return self.answer(200, STORE.sync_all(user, q, body))
            data = STORE.file_download(user, q)
            if data is None:
                return self.answer(404, {"error": True, "error_message": "File not found"})
            return self.answer(200, data, "application/octet-stream")
        if url.path.startswith("/_updates/"):
            folder = os.path.join(STATE, "updates")
            name = urllib.parse.unquote(url.path[len("/_updates/"):])
            if name == "":
                ext = "." + q.get("ext", "zip").lower()
                names = sorted(n for n in os.listdir(folder) if n.lower().endswith(ext))
                return self.answer(200, [{"name": n} for n in names])
            path = os.path.join(folder, os.path.basename(name))
            if os.path.isfile(path):
                with open(path, "rb") as f:
                    return self.answer(200, f.read(), "application/zip")
        self.answer(404, {"error": True, "error_message": "Not found"})


if __name__ == "__main__":
    server = ThreadingHTTPServer(("127.0.0.1", int(os.environ.get("PORT", "443"))), Handler)
    ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    ctx.load_cert_chain(os.path.join(STATE, "server.crt"), os.path.join(STATE, "server.key"))
    server.socket = ctx.wrap_socket(server.socket, server_side=True, do_handshake_on_connect=False)
    server.serve_forever()
