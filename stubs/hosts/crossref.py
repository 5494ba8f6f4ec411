"""Stand-in for the Crossref REST API work look-up that the Crossref dates job calls (there is no
internet here): GET https://api.crossref.org/works/<DOI> answers {"status":"ok","message":{"DOI":..,
"published-online":{"date-parts":[[y,m,d]]},"published-print":{"date-parts":[[y,m,d]]}}}, leaving out
a date that is blank, or 404 for an unknown DOI. Computed from the data store
DIR/api.crossref.org/works.tsv (lines "doi<TAB>online date<TAB>print date", dates as y-m-d). DOIs are
compared case-insensitively.
"""
import json, os, urllib.parse

HOSTS = ["api.crossref.org"]


def handle(req):
    if not req.path.startswith("/works/"):
        return 404, {}, "Not found"
    doi = urllib.parse.unquote(req.path[len("/works/"):]).strip().lower()
    path = os.path.join(req.store, "works.tsv")
    rows = open(path, encoding="utf-8").read().splitlines() if os.path.isfile(path) else []
    for row in rows:
        f = (row.split("\t") + ["", ""])[:3]
        if f[0].strip().lower() == doi:
            msg = {"DOI": f[0].strip()}
            for key, date in (("published-online", f[1]), ("published-print", f[2])):
                if date.strip():
                    msg[key] = {"date-parts": [[int(p) for p in date.strip().split("-")]]}
            return 200, {"Content-Type": "application/json"}, json.dumps({"status": "ok", "message": msg})
    return 404, {"Content-Type": "text/plain"}, "Resource not found."
