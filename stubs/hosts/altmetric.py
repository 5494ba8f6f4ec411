"""Stand-in for the Altmetric API (api.altmetric.com) that the Altmetric look-up and the Dimensions jobs
call (there is no internet here): GET /v1/doi/<DOI>, /v1/pmid/<id>, /v1/arxiv/<id> or /v1/id/<Altmetric
ID>, with an optional ?key=, answers the record's JSON object, or 404 "Not Found" for an ID that the
store lacks.

Computed from the data store DIR/api.altmetric.com/articles.tsv: a header line naming the fields
(altmetric_id, doi, pmid, arxiv_id, title, score, cited_by_tweeters_count, readers_count, ...), then one
article a line; a value that is a number is sent as a number, an empty one is left out. DOIs are
compared case-insensitively.
"""
import json, os, urllib.parse

HOSTS = ["api.altmetric.com"]
KINDS = {"doi": "doi", "pmid": "pmid", "arxiv": "arxiv_id", "id": "altmetric_id"}


def value(v):
    try:
        return int(v)
    except ValueError:
        try:
            return float(v)
        except ValueError:
            return v


def handle(req):
    parts = req.path.split("/", 3)
    if len(parts) < 4 or parts[1] != "v1" or parts[2] not in KINDS:
        return 404, {"Content-Type": "text/plain"}, "Not Found"
    wanted = urllib.parse.unquote(parts[3]).strip().lower()
    path = os.path.join(req.store, "articles.tsv")
    lines = open(path, encoding="utf-8").read().splitlines() if os.path.isfile(path) else []
    head = lines[0].split("\t") if lines else []
    for line in lines[1:]:
        rec = dict(zip(head, line.split("\t")))
        if rec.get(KINDS[parts[2]], "").strip().lower() == wanted:
            body = {k: value(v) for k, v in rec.items() if v != ""}
            return 200, {"Content-Type": "application/json"}, json.dumps(body)
    return 404, {"Content-Type": "text/plain"}, "Not Found"
