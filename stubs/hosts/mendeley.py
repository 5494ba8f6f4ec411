"""Stand-in for the Mendeley API that the Mendeley reader job calls (there is no internet here):
- POST https://api-oauth2.mendeley.com/oauth/token (grant_type authorization_code with any non-empty
  code the user types, or refresh_token): signs in, answering {"access_token", "token_type",
  "expires_in", "refresh_token"}; the tokens are made from the code, and each one given is recorded in
  DIR/api-oauth2.mendeley.com/tokens.txt;
- GET https://api-oauth2.mendeley.com/oapi/documents/details/<id>/[?type=doi|pmid] with
  "Authorization: Bearer <token>" (a token not given out is answered 401): the document's reader data
  as JSON, with an X-RateLimit-Remaining header (500 less the requests made so far); an unknown
  document is answered 404.
Documents come from the data store DIR/api-oauth2.mendeley.com/documents.tsv, lines
"mendeley id<TAB>doi<TAB>pmid<TAB>readers<TAB>discipline<TAB>country<TAB>status<TAB>nihms id<TAB>pmc id".
"""
import hashlib, json, os, urllib.parse

HOSTS = ["api-oauth2.mendeley.com"]
JSON = {"Content-Type": "application/json; charset=utf-8"}
COLS = ["id", "doi", "pmid", "readers", "discipline", "country", "status", "nihms_id", "pmc_id"]


def tokens(store):
    path = os.path.join(store, "tokens.txt")
    return open(path).read().split() if os.path.isfile(path) else []


def handle(req):
    os.makedirs(req.store, exist_ok=True)
    if req.path == "/oauth/token" and req.method == "POST":
        form = urllib.parse.parse_qs(req.body.decode("ascii", "replace"))
        grant = (form.get("code") or form.get("refresh_token") or [""])[0]
        if not grant:
            return 400, JSON, json.dumps({"error": "invalid_grant"})
        access = "at" + hashlib.sha1(grant.encode()).hexdigest()[:20]
        with open(os.path.join(req.store, "tokens.txt"), "a") as f:
            f.write(access + "\n")
        return 200, JSON, '{"access_token":"%s","token_type":"bearer","expires_in":3600,"refresh_token":"rt%s"}' % (access, access[2:])
    if req.path.startswith("/oapi/documents/details/"):
        auth = req.headers.get("Authorization") or req.headers.get("authorization") or ""
        if not auth.startswith("Bearer ") or auth[7:].strip() not in tokens(req.store):
            return 401, JSON, json.dumps({"error": "unauthorized"})
        count_file = os.path.join(req.store, "requests.count")
        made = int(open(count_file).read() or 0) + 1 if os.path.isfile(count_file) else 1
        open(count_file, "w").write(str(made))
        ident = req.path[len("/oapi/documents/details/"):].strip("/")
        while urllib.parse.unquote(ident) != ident:
            ident = urllib.parse.unquote(ident)
        col = {"doi": 1, "pmid": 2}.get((req.query.get("type") or [""])[0], 0)
        path = os.path.join(req.store, "documents.tsv")
        for line in (open(path, encoding="utf-8") if os.path.isfile(path) else []):
            r = (line.rstrip("\r\n").split("\t") + [""] * 9)[:9]
            if r[col].strip().lower() == ident.lower():
                doc = dict(zip(COLS, r))
                doc["readers"] = int(doc["readers"] or 0)
                headers = dict(JSON, **{"X-RateLimit-Remaining": str(max(0, 500 - made))})
                return 200, headers, json.dumps(doc, separators=(",", ":"))
        return 404, JSON, json.dumps({"error": "not found"})
    return 404, JSON, json.dumps({"error": "not found"})
