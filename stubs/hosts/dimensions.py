"""Stand-in for the Dimensions API (app.dimensions.ai) that the scheduled Dimensions search job calls
(there is no internet here): POST /api/auth.json with {"username", "password"} (any non-empty pair) answers
{"token": ...}; POST /api/dsl.json with the header Authorization: JWT <that token> and a DSL query as its
body, such as  search publications for "open data" return publications limit 49 skip 49, answers
{"_stats": {"total_count", "limit", "offset"}, "publications": [...]}: the publications whose title or
abstract holds every word of the quoted text, a page of them. A wrong token gets 403, an unreadable query
400.

Computed from the data store DIR/app.dimensions.ai/publications.jsonl: one publication a line, a JSON
object with the fields that Dimensions returns (id, title, journal {id, title}, year, volume, issue, pages,
doi, type, times_cited, author_affiliations, abstract, ...), sent with its id first.
"""
import hashlib, json, os, re

HOSTS = ["app.dimensions.ai"]
ISSUED = set()


def token(user):
    return hashlib.sha1(("standin:" + user).encode()).hexdigest()


def handle(req):
    body = req.body.decode("utf-8", "replace")
    if req.method != "POST":
        return 405, {"Content-Type": "application/json"}, '{"error": "POST only"}'
    if req.path == "/api/auth.json":
        try:
            cred = json.loads(body)
        except ValueError:
            return 400, {"Content-Type": "application/json"}, '{"error": "bad JSON"}'
        if not cred.get("username") or not cred.get("password"):
            return 401, {"Content-Type": "application/json"}, '{"error": "Invalid credentials"}'
        ISSUED.add(token(cred["username"]))
        return 200, {"Content-Type": "application/json"}, json.dumps({"token": token(cred["username"])})
    if req.path != "/api/dsl.json":
        return 404, {"Content-Type": "application/json"}, '{"error": "Not found"}'
    auth = req.headers.get("Authorization", "")
    path = os.path.join(req.store, "publications.jsonl")
    pubs = [json.loads(l) for l in open(path, encoding="utf-8")] if os.path.isfile(path) else []
    if not auth.startswith("JWT ") or auth[4:].strip() not in ISSUED:
        return 403, {"Content-Type": "application/json"}, '{"error": "Forbidden"}'
    m = re.search(r'search\s+publications.*?\bfor\s+"((?:[^"\\]|\\.)*)"', body, re.S)
    if not m:
        return 400, {"Content-Type": "application/json"}, '{"errors": {"query": {"header": "Semantic errors found"}}}'
    words = re.findall(r"\w+", m.group(1).lower())
    limit = int((re.search(r"\blimit\s+(\d+)", body) or [0, "20"])[1])
    skip = int((re.search(r"\bskip\s+(\d+)", body) or [0, "0"])[1])
    hits = [p for p in pubs if all(w in re.findall(r"\w+", (p.get("title", "") + " " + p.get("abstract", "")).lower()) for w in words)]
    page = [dict([("id", p.get("id", ""))] + [(k, v) for k, v in p.items() if k != "id"]) for p in hits[skip:skip + limit]]
    return 200, {"Content-Type": "application/json"}, json.dumps({"_stats": {"total_count": len(hits), "limit": limit, "offset": skip}, "publications": page})
