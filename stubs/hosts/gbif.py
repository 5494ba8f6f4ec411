"""Stand-in for the two GBIF APIs that the GBIF online jobs call (there is no internet here):

- GET http://api.gbif.org/v1/dataset?limit=L[&offset=O] answers GBIF's paged dataset list,
  {"offset":O,"limit":L,"endOfRecords":..,"count":N,"results":[{"key":..,"installationKey":..,
  "publishingOrganizationKey":..,"doi":..,"type":..,"title":..,"created":..,"modified":..}, ...]},
  computed from the data store DIR/api.gbif.org/datasets.tsv (lines "key<TAB>installationKey<TAB>
  publishingOrganizationKey<TAB>doi<TAB>type<TAB>title<TAB>created<TAB>modified"; blank fields left out).
- GET https://www.gbif.org/api/resource/search?contentType=literature&gbifDatasetKey=K[&offset=O]
  answers the literature citing dataset K, 20 a page, {"offset":O,"limit":20,"endOfRecords":..,
  "count":N,"results":[{"title":..,"year":..,"source":..,"authors":[{"firstName":..,"lastName":..}],
  "identifiers":{"doi":..},"id":..,"contentType":"literature"}, ...]}, computed from
  DIR/www.gbif.org/literature.tsv (lines "datasetKey<TAB>id<TAB>title<TAB>year<TAB>source<TAB>doi<TAB>
  firstName<TAB>lastName").
Any other path is answered 404.
"""
import json, os

HOSTS = ["api.gbif.org", "www.gbif.org"]


def rows(req, name, width):
    path = os.path.join(req.store, name)
    lines = open(path, encoding="utf-8").read().splitlines() if os.path.isfile(path) else []
    return [(line.split("\t") + [""] * width)[:width] for line in lines if line.strip()]


def page(req, items, limit):
    offset = int((req.query.get("offset") or ["0"])[0])
    body = {"offset": offset, "limit": limit, "endOfRecords": offset + limit >= len(items),
            "count": len(items), "results": items[offset:offset + limit]}
    return 200, {"Content-Type": "application/json"}, json.dumps(body, separators=(",", ":"))


def handle(req):
    if req.host == "api.gbif.org" and req.path == "/v1/dataset":
        names = ["key", "installationKey", "publishingOrganizationKey", "doi", "type", "title", "created", "modified"]
        items = [{n: v for n, v in zip(names, r) if v} for r in rows(req, "datasets.tsv", 8)]
        return page(req, items, int((req.query.get("limit") or ["20"])[0]))
    if req.host == "www.gbif.org" and req.path == "/api/resource/search":
        key = (req.query.get("gbifDatasetKey") or [""])[0]
        items = [{"title": r[2], "year": int(r[3]) if r[3].isdigit() else None, "source": r[4],
                  "authors": [{"firstName": r[6], "lastName": r[7]}], "identifiers": {"doi": r[5]},
                  "id": r[1], "contentType": "literature"}
                 for r in rows(req, "literature.tsv", 8) if r[0] == key]
        return page(req, items, 20)
    return 404, {"Content-Type": "text/plain"}, "Not found"
