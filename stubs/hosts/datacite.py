"""Stand-in for the DataCite works API that the DataCite job calls (there is no internet here):
GET https://api.datacite.org/works?data-center-id=C or ?member-id=M [&page[number]=P] answers 25 works
a page in DataCite's JSON:API layout, {"data":[{"id":"https://doi.org/<doi>","type":"works",
"attributes":{"doi":..,"url":..,"title":..,"container-title":..,"data-center-id":..,"member-id":..,
"published":..,"author":[{"literal":..}]},"relationships":{"data-center":{"data":{"id":..,
"type":"data-centers"}}}}, ...],"meta":{"total":N,"total-pages":P,"page":P}}, computed from the data
store DIR/api.datacite.org/works.tsv (lines "doi<TAB>data-center-id<TAB>member-id<TAB>title<TAB>
container-title<TAB>published<TAB>author"). Any other path is answered 404.
"""
import json, os

HOSTS = ["api.datacite.org"]
SIZE = 25


def handle(req):
    if req.path != "/works":
        return 404, {"Content-Type": "text/plain"}, "Not found"
    centre = (req.query.get("data-center-id") or [""])[0].lower()
    member = (req.query.get("member-id") or [""])[0].lower()
    number = int((req.query.get("page[number]") or ["1"])[0])
    path = os.path.join(req.store, "works.tsv")
    lines = open(path, encoding="utf-8").read().splitlines() if os.path.isfile(path) else []
    works = []
    for line in lines:
        f = (line.split("\t") + [""] * 7)[:7]
        if line.strip() and (not centre or f[1].lower() == centre) and (not member or f[2].lower() == member):
            works.append({"id": "https://doi.org/" + f[0], "type": "works",
                          "attributes": {"doi": f[0], "url": "https://doi.org/" + f[0], "title": f[3],
                                         "container-title": f[4], "data-center-id": f[1], "member-id": f[2],
                                         "published": f[5], "author": [{"literal": f[6]}]},
                          "relationships": {"data-center": {"data": {"id": f[1], "type": "data-centers"}}}})
    pages = (len(works) + SIZE - 1) // SIZE
    body = {"data": works[(number - 1) * SIZE:number * SIZE],
            "meta": {"total": len(works), "total-pages": pages, "page": number}}
    return 200, {"Content-Type": "application/json"}, json.dumps(body, separators=(",", ":"))
