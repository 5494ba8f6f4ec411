"""Stand-in for the Crossref REST API work look-up that the Crossref dates job calls (there is no
internet here): GET https://api.crossref.org/works/<DOI> answers {"status":"ok","message":{"DOI":..,
"published-online":{"date-parts":[[y,m,d]]},"published-print":{"date-parts":[[y,m,d]]}}}, leaving out
a date that is blank, or 404 for an unknown DOI. Computed from the data store
DIR/api.crossref.org/works.tsv (lines "doi<TAB>online date<TAB>print date", dates as y-m-d). DOIs are
compared case-insensitively.

It also stands in for Crossref's search service that the DOI look-up job calls: GET
http://search.labs.crossref.org/dois?q=<words>&page=P&rows=N answers a JSON list of the best N works,
each {"doi", "score", "normalizedScore", "title", "fullCitation", "year"}: the score is the number of the
query's words found in the work's title and citation, works without any left out, the best first. From
DIR/search.labs.crossref.org/works.tsv (lines "doi<TAB>year<TAB>title<TAB>full citation").
"""
import json, os, re, urllib.parse

HOSTS = ["api.crossref.org", "search.labs.crossref.org"]


def search(req):
    words = set(re.findall(r"\w+", req.query.get("q", [""])[0].lower()))
    rows, page = int(req.query.get("rows", ["20"])[0]), int(req.query.get("page", ["1"])[0])
    path = os.path.join(req.store, "works.tsv")
    found = []
    for row in (open(path, encoding="utf-8").read().splitlines() if os.path.isfile(path) else []):
        f = (row.split("\t") + ["", "", ""])[:4]
        score = len(words & set(re.findall(r"\w+", (f[2] + " " + f[3]).lower())))
        if score:
            found.append((score, f))
    found.sort(key=lambda x: -x[0])
    best = found[0][0] if found else 1
    hits = [{"doi": "http://dx.doi.org/" + f[0], "score": float(score), "normalizedScore": int(100 * score / best),
             "title": f[2], "fullCitation": f[3], "year": f[1]} for score, f in found[(page - 1) * rows:page * rows]]
    return 200, {"Content-Type": "application/json"}, json.dumps(hits)


def handle(req):
    if req.host == "search.labs.crossref.org":
        return search(req)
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
