#!/usr/bin/env python3
"""Stand-in for the Facebook REST service, for tests and trials on this machine.

An HTTPS server on 127.0.0.1:8443 that answers POST /restserver.php with the methods that
FacebookRestClient calls, worked out from data.json beside it, and GET /pic/... with a blank
placeholder PNG. Sign-in is a plain stand-in: any token it issued signs in the data's
signed_in_user. stubs/facebook/start makes its certificate and starts it.
"""
import hashlib
import http.server
import json
import os
import re
import secrets
import ssl
import struct
import threading
import urllib.parse
import zlib
from xml.sax.saxutils import escape

HERE = os.path.dirname(os.path.abspath(__file__))
PORT = 8443
with open(os.path.join(HERE, "data.json"), encoding="utf-8") as data_file:
    DATA = json.load(data_file)
APPS = {app["api_key"]: app for app in DATA["applications"]}
USERS = {user["uid"]: user for user in DATA["users"]}
LOCK = threading.Lock()
TOKENS = {}    # auth token -> api_key
SESSIONS = {}  # session key -> api_key, uid, secret and the last call_id
NO_SESSION = ("auth.createToken", "auth.getSession")


class Fault(Exception):
    def __init__(self, code, message):
        super().__init__(message)
        self.code, self.message = code, message


def element(name, value):
    """Each element starts on a line of its own; a dict holds children, a list repeats the name."""
    if isinstance(value, list):
        return "".join(element(name, item) for item in value)
    inner = render(value.items()) if isinstance(value, dict) else escape(str(value))
    return "\n<%s>%s</%s>" % (name, inner, name)


def render(pairs):
    """Elements in the order given, which for users is the order of the fields asked for."""
    return "".join(element(k, v) for k, v in pairs)


def reply(method, result):
    root = method.replace(".", "_") + "_response"
    body = escape(result) if isinstance(result, str) else render(result) + "\n"
    return '<?xml version="1.0" encoding="UTF-8"?>\n<%s xmlns="urn:stand-in:restserver">%s</%s>\n' % (root, body, root)


def signature(args, secret):
    signed = "".join("%s=%s" % (key, args[key]) for key in sorted(args) if key != "sig")
    return hashlib.md5((signed + secret).strip(" ").encode("utf-8")).hexdigest()


def ids(args, name):
    if not args.get(name):
        raise Fault(100, "Invalid parameter: %s" % name)
    return [item.strip() for item in args.get(name, "").split(",") if item.strip()]


def number(text, name):
    try:
        return float(text)
    except ValueError:
        raise Fault(100, "Invalid parameter: %s" % name)


def are_friends(uid1, uid2):
    return [uid1, uid2] in DATA["friends"] or [uid2, uid1] in DATA["friends"]


def friends_of(uid):
    return [other for other in USERS if are_friends(uid, other)]


def user_fields(uid, fields, app):
    user = USERS[uid]
    return {field: (1 if uid in app["users"] else 0) if field == "is_app_user" else user.get(field, "")
            for field in fields}


def auth_create_token(args, app, session):
    token = secrets.token_hex(16)
    TOKENS[token] = app["api_key"]
    return token


def auth_get_session(args, app, session):
    if TOKENS.get(args.get("auth_token")) != app["api_key"]:
        raise Fault(100, "Invalid parameter: auth_token")
    # Sessions never expire, which the service tells with expires 0.
    uid, secret = DATA["signed_in_user"], secrets.token_hex(16)
    key = "%s-%s" % (secrets.token_hex(12), uid)
    SESSIONS[key] = {"api_key": app["api_key"], "uid": uid, "secret": secret,
                     "call_id": number(args.get("call_id", "0"), "call_id")}
    return [("session_key", key), ("uid", uid), ("expires", 0), ("secret", secret)]


def users_get_logged_in_user(args, app, session):
    return session["uid"]


def users_get_info(args, app, session):
    fields = ids(args, "fields")
    return [("user", [user_fields(uid, fields, app) for uid in ids(args, "uids") if uid in USERS])]


def fql_query(args, app, session):
    match = re.fullmatch(r"\s*SELECT\s+(.+?)\s+FROM\s+(\w+)\s+WHERE\s+(\w+)\s*=\s*(['\"]?)(.*?)\4\s*",
                         args.get("query", ""), re.IGNORECASE | re.DOTALL)
    tables = {"user": list(USERS.values()), "event": DATA["events"], "group": DATA["groups"]}
    if not match or match.group(2).lower() not in tables:
        raise Fault(601, "Parser error: unexpected query")
    table = match.group(2).lower()
    rows = tables[table]
    known = {field for row in rows for field in row} | ({"is_app_user"} if table == "user" else set())
    fields = [field.strip() for field in match.group(1).split(",")]
    for field in fields + [match.group(3)]:
        if field not in known:
            raise Fault(602, "Parser error: unknown field %s" % field)
    found = [row for row in rows if str(row.get(match.group(3), "")) == match.group(5)]
    if table == "user":
        return [("user", [user_fields(row["uid"], fields, app) for row in found])]
    return [(table, [{field: row.get(field, "") for field in fields} for row in found])]


def events_get(args, app, session):
    uid = args.get("uid") or session["uid"]
    if args.get("eids"):
        events = [event for event in DATA["events"] if event["eid"] in ids(args, "eids")]
    else:
        events = [event for event in DATA["events"]
                  if any(uid in replies for replies in DATA["event_members"][event["eid"]].values())]
    if args.get("start_date"):
        events = [event for event in events if event["start_time"] >= number(args["start_date"], "start_date")]
    if args.get("end_date"):
        events = [event for event in events if event["start_time"] <= number(args["end_date"], "end_date")]
    if args.get("rsvp_status"):
        events = [event for event in events
                  if uid in DATA["event_members"][event["eid"]].get(args["rsvp_status"], [])]
    return [("event", events)]


def member_lists(table, args, name, names):
    lists = DATA[table].get(args.get(name))
    if lists is None:
        raise Fault(100, "Invalid parameter: %s" % name)
    return [(listed, {"uid": lists[listed]}) for listed in names]


def events_get_members(args, app, session):
    return member_lists("event_members", args, "eid", ("attending", "unsure", "declined", "not_replied"))


def friends_get(args, app, session):
    return [("uid", friends_of(session["uid"]))]


def friends_get_app_users(args, app, session):
    return [("uid", [uid for uid in friends_of(session["uid"]) if uid in app["users"]])]


def friends_are_friends(args, app, session):
    uids1, uids2 = ids(args, "uids1"), ids(args, "uids2")
    if len(uids1) != len(uids2):
        raise Fault(100, "Invalid parameter: uids1 and uids2 differ in length")
    return [("friend_info", [{"uid1": uid1, "uid2": uid2, "are_friends": int(are_friends(uid1, uid2))}
                             for uid1, uid2 in zip(uids1, uids2)])]


def groups_get(args, app, session):
    uid = args.get("uid") or session["uid"]
    if args.get("gids"):
        return [("group", [group for group in DATA["groups"] if group["gid"] in ids(args, "gids")])]
    roles = DATA["group_members"]
    return [("group", [group for group in DATA["groups"]
                       if any(uid in roles[group["gid"]][role] for role in ("members", "admins", "officers"))])]


def group_get_members(args, app, session):
    return member_lists("group_members", args, "gid", ("members", "admins", "officers", "not_replied"))


def notifications_get(args, app, session):
    uid = session["uid"]
    counts = DATA["notifications"].get(uid, {})
    empty = {"unread": 0, "most_recent": 0}
    return [("messages", counts.get("messages", empty)), ("pokes", counts.get("pokes", empty)),
            ("shares", counts.get("shares", empty)),
            ("friend_requests", {"uid": [sender for sender, to in DATA["friend_requests"] if to == uid]}),
            ("group_invites", {"gid": [gid for gid, roles in DATA["group_members"].items()
                                       if uid in roles["not_replied"]]}),
            ("event_invites", {"eid": [eid for eid, replies in DATA["event_members"].items()
                                       if uid in replies["not_replied"]]})]


def photos_get_albums(args, app, session):
    uid = ids(args, "uid")[0]
    return [("album", [dict(album, size=sum(photo["aid"] == album["aid"] for photo in DATA["photos"]))
                       for album in DATA["albums"] if album["owner"] == uid])]


def photos_get(args, app, session):
    if not (args.get("subj_id") or args.get("aid") or args.get("pids")):
        raise Fault(100, "Invalid parameter: subj_id, aid or pids")
    photos = DATA["photos"]
    if args.get("subj_id"):
        photos = [photo for photo in photos if [photo["pid"], args["subj_id"]] in DATA["photo_tags"]]
    if args.get("aid"):
        photos = [photo for photo in photos if photo["aid"] == args["aid"]]
    if args.get("pids"):
        photos = [photo for photo in photos if photo["pid"] in ids(args, "pids")]
    return [("photo", photos)]


def update_decode_ids(args, app, session):
    return [("id_map", [{"old_id": old, "new_id": DATA["id_map"][old]}
                        for old in ids(args, "ids") if old in DATA["id_map"]])]


METHODS = {
    "auth.createToken": auth_create_token, "auth.getSession": auth_get_session,
    "users.getLoggedInUser": users_get_logged_in_user, "users.getInfo": users_get_info,
    "fql.query": fql_query, "events.get": events_get, "events.getMembers": events_get_members,
    "friends.get": friends_get, "friends.getAppUsers": friends_get_app_users,
    "friends.areFriends": friends_are_friends, "groups.get": groups_get,
    "group.getMembers": group_get_members, "notifications.get": notifications_get,
    "photos.getAlbums": photos_get_albums, "photos.get": photos_get, "update.decodeIDs": update_decode_ids,
}


def call(args):
    """Checks the application, the signature, the session and the call_id, then runs the method."""
    app = APPS.get(args.get("api_key"))
    if app is None:
        raise Fault(101, "Invalid API key")
    method = args.get("method", "")
    method = method[len("facebook."):] if method.startswith("facebook.") else method
    if method not in METHODS:
        raise Fault(3, "Unknown method")
    with LOCK:
        session = SESSIONS.get(args.get("session_key"))
        keys = [app["secret"]] + ([session["secret"]] if session else [])
        if args.get("sig") not in [signature(args, key) for key in keys]:
            raise Fault(104, "Incorrect signature")
        if method not in NO_SESSION:
            if session is None or session["api_key"] != app["api_key"]:
                raise Fault(102, "Session key invalid or no longer valid")
            call_id = number(args.get("call_id", ""), "call_id")
            if call_id <= session["call_id"]:
                raise Fault(103, "Invalid call_id")
            session["call_id"] = call_id
        return method, METHODS[method](args, app, session)


def blank_png(size=50):
    def chunk(kind, data):
        return struct.pack(">I", len(data)) + kind + data + struct.pack(">I", zlib.crc32(kind + data))
    rows = b"".join(b"\0" + b"\xdd\xdd\xdd" * size for _ in range(size))
    return b"\x89PNG\r\n\x1a\n" + chunk(b"IHDR", struct.pack(">IIBBBBB", size, size, 8, 2, 0, 0, 0)) + \
        chunk(b"IDAT", zlib.compress(rows)) + chunk(b"IEND", b"")


class Handler(http.server.BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def do_POST(self):
        if self.path != "/restserver.php":
            return self.send_error(404)
        body = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("utf-8", "replace")
        args = dict(urllib.parse.parse_qsl(body, keep_blank_values=True))
        try:
            xml = reply(*call(args))
        except Fault as fault:
            xml = reply("error", [("error_code", fault.code), ("error_msg", fault.message),
                                  ("request_args", {"arg": [{"key": k, "value": v} for k, v in args.items()]})])
        self.answer("text/xml; charset=utf-8", xml.encode("utf-8"))

    def do_GET(self):
        if not self.path.startswith("/pic/"):
            return self.send_error(404)
        self.answer("image/png", blank_png())

    def answer(self, content_type, content):
        self.send_response(200)
        self.send_header("Content-Type", content_type)
        self.send_header("Content-Length", str(len(content)))
        self.end_headers()
        self.wfile.write(content)


if __name__ == "__main__":
    server = http.server.ThreadingHTTPServer(("127.0.0.1", PORT), Handler)
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.load_cert_chain(os.path.join(HERE, "cert.pem"), os.path.join(HERE, "key.pem"))
    server.socket = context.wrap_socket(server.socket, server_side=True)
    server.serve_forever()
