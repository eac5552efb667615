# Stand-in for the sync part of the cloud service (app.datacloud.example/_sync/: action=sync_all and
# action=file_download), which can't be had. server.py routes those requests here (SyncStore).
# State lives in memory and is built from the seed file at each start.
#
# Protocol (JSON over HTTPS POST; every sync_all answer carries "result": "OK" or "KO").
#   Query: token, db, tid_sync, dos, dmodel, and
#     - partial_send=1                    upload block, more follow: stored, answer {"result","tid"}
#     - partial=N&partial_from=K          (last upload block, or a download page request) after
#                                         storing the body the answer is page K..K+N of the download
#   Body (upload; a download request's body {"XXX":[""]} carries none of these keys):
#     so_tables, so_fields, so_users  records with the columns of the client's tables; so_tables is
#                                     keyed by tablename, so_fields by tablename|fieldname, so_users
#                                     by gguid
#     delete_tables, delete_fields    [{"tid","tablename","fieldname"}]: marks the record eli=1
#     rows   [{"gguid","tid","arc","ut","uta","client","tablename","command":"insert",
#              "cvalues":"<JSON object of the row's columns, as a string>"}]
#            or {"gguid","tid","tablename","command":"delete"}; rows of tables the cloud schema does
#            not hold (eli=0) are ignored
#   Every stored record gets a new server tid (yyyyMMddHHmmss UTC, increasing): a row's "tid" and
#   the "tid" inside its cvalues become that tid.
#   Download answer: {"result":"OK", "tid": server's current tid, "total": count of rows and
#     deletions newer than tid_sync (all when 0), "reset": true when tid_sync is not 0 and not
#     a tid of this store (older than the load of the database's content, or newer than the
#     current tid): the client must wipe its copy and sync again from 0,
#     "rows": that list ordered by tid, from partial_from, at most partial,
#     and on the page from 0 only: "so_tables", "so_fields", "so_users" newer than tid_sync}
#   KO: {"result":"KO","code":"E401"|"E403"|"E400","message":...} for an unknown token, a database
#     that is not the user's or not in the seed, a body that is not JSON.
#   file_download: query tablename, gguid (the "gguidfile" of the field's JSON value
#     {"gguidfile":...,"filename":...}), thumb=1 for the thumbnail -> the bytes.
#
# Seed (seed.json, per database entry, besides name/label/seed/owner/users):
#   "tables": [so_tables records, at least tablename], "fields": [so_fields records, at least
#   tablename, fieldname, fieldtype], "rows": {tablename: [column values, gguid included; a dict
#   value is stored as its JSON text]}, "files": [{"tablename","gguid","filename","base64",
#   "thumb_base64" (optional)}]. so_users come from the seed users of the database.
import base64, datetime, hashlib, json, threading, uuid


def stamp(dt):
    return int(dt.strftime("%Y%m%d%H%M%S"))


class SyncStore:
    def __init__(self, seed):
        self.lock = threading.Lock()
        self.dbs = {}
        users = {u["id"]: u for u in seed["users"]}
        for d in seed["databases"]:
            db = {"seed": d, "last": datetime.datetime.utcnow().replace(microsecond=0),
                  "tables": {}, "fields": {}, "users": {}, "rows": {}, "deleted": {}, "files": {}}
            db["base"] = stamp(db["last"])
            tid = db["base"]
            for t in d.get("tables", []):
                self.put(db["tables"], t["tablename"], dict({"gguid": self.gid(d, t["tablename"]), "eli": 0}, **t), tid)
            for f in d.get("fields", []):
                key = f["tablename"] + "|" + f["fieldname"]
                self.put(db["fields"], key, dict({"gguid": self.gid(d, key), "eli": 0, "fieldlabel": f["fieldname"]}, **f), tid)
            for uid in sorted(set(d.get("users", [])) | {d["owner"]}):
                u = users[uid]
                admin = 1 if uid == d["owner"] else 0
                rec = {"gguid": self.gid(d, "user|%d" % uid), "eli": 0, "arc": 0, "ut": "", "username": u["email"],
                       "password_hash": hashlib.sha256(u["password"].encode()).hexdigest(),
                       "param": json.dumps({"is_user": 1, "is_admin": admin}), "categories": 1, "admin": admin, "id": uid}
                self.put(db["users"], rec["gguid"], rec, tid)
            for name, rows in d.get("rows", {}).items():
                for r in rows:
                    values = {k: json.dumps(v) if isinstance(v, dict) else v for k, v in r.items()}
                    values = dict({"eli": 0, "arc": 0, "ut": "", "uta": ""}, **values)
                    self.store_row(db, {"gguid": r["gguid"], "tablename": name, "command": "insert",
                                        "arc": 0, "ut": "", "uta": "", "client": 0,
                                        "cvalues": json.dumps(values)}, tid)
            for f in d.get("files", []):
                data = base64.b64decode(f["base64"])
                thumb = base64.b64decode(f["thumb_base64"]) if "thumb_base64" in f else data
                db["files"][(f["tablename"], f["gguid"])] = (data, thumb)
            self.dbs[d["name"]] = db

    @staticmethod
    def gid(d, key):
        return str(uuid.uuid5(uuid.NAMESPACE_URL, d["name"] + "/" + key))

    @staticmethod
    def put(coll, key, rec, tid):
        rec = dict(rec)
        rec["tid"] = tid
        coll[key] = rec

    def new_tid(self, db):
        now = datetime.datetime.utcnow().replace(microsecond=0)
        db["last"] = max(now, db["last"] + datetime.timedelta(seconds=1))
        return stamp(db["last"])

    def store_row(self, db, rec, tid):
        key = (rec["tablename"], rec["gguid"])
        if rec.get("command") == "delete":
            db["rows"].pop(key, None)
            db["deleted"][key] = {"gguid": rec["gguid"], "tablename": rec["tablename"], "command": "delete", "tid": tid}
            return
        values = json.loads(rec.get("cvalues") or "{}")
        values["tid"] = tid
        rec = dict(rec, tid=tid, cvalues=json.dumps(values))
        db["deleted"].pop(key, None)
        db["rows"][key] = rec

    def find(self, user, query):
        if user is None:
            return None, {"result": "KO", "code": "E401", "message": "Unknown token"}
        db = self.dbs.get(query.get("db", ""))
        if db is None or (user["id"] != db["seed"]["owner"] and user["id"] not in db["seed"].get("users", [])):
            return None, {"result": "KO", "code": "E403", "message": "The cloud database does not exist or is not yours"}
        return db, None

    def sync_all(self, user, query, body):
        db, ko = self.find(user, query)
        if ko:
            return ko
        try:
            data = json.loads(body.decode("utf-8") or "{}")
            tid_sync = float(query.get("tid_sync") or 0)
        except ValueError as ex:
            return {"result": "KO", "code": "E400", "message": "Bad request: %s" % ex}
        with self.lock:
            if any(data.get(k) for k in ("so_tables", "so_fields", "so_users", "delete_tables", "delete_fields", "rows")):
                tid = self.new_tid(db)
                for t in data.get("so_tables") or []:
                    self.put(db["tables"], t["tablename"].lower(), t, tid)
                for f in data.get("so_fields") or []:
                    self.put(db["fields"], (f["tablename"] + "|" + f["fieldname"]).lower(), f, tid)
                for u in data.get("so_users") or []:
                    self.put(db["users"], u["gguid"], u, tid)
                for kind, coll in (("delete_tables", "tables"), ("delete_fields", "fields")):
                    for d in data.get(kind) or []:
                        key = d["tablename"] if kind == "delete_tables" else d["tablename"] + "|" + d["fieldname"]
                        if key.lower() in db[coll]:
                            self.put(db[coll], key.lower(), dict(db[coll][key.lower()], eli=1), tid)
                for r in data.get("rows") or []:
                    t = db["tables"].get(r.get("tablename", "").lower())
                    if t and not t.get("eli"):
                        self.store_row(db, r, tid)
            current = stamp(db["last"])
            if "partial" not in query:
                return {"result": "OK", "tid": current}
            size, start = int(query["partial"]), int(float(query.get("partial_from") or 0))
            rows = sorted((r for r in list(db["rows"].values()) + list(db["deleted"].values()) if r["tid"] > tid_sync),
                          key=lambda r: (r["tid"], r["tablename"], r["gguid"]))
            answer = {"result": "OK", "tid": current, "total": len(rows), "reset": 0 < tid_sync and not db["base"] <= tid_sync <= current,
                      "rows": rows[start:start + size]}
            if start == 0:
                for coll in ("tables", "fields", "users"):
                    answer["so_" + coll] = [r for r in db[coll].values() if r["tid"] > tid_sync]
            return answer

    def file_download(self, user, query):
        db, ko = self.find(user, query)
        if ko:
            return None
        with self.lock:
            f = db["files"].get((query.get("tablename", ""), query.get("gguid", "")))
        if f is None:
            return None
        return f[1] if query.get("thumb") == "1" else f[0]
