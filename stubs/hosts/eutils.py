"""Stand-in for NCBI E-utilities efetch, as the PubMed jobs call it (there is no internet here):
GET https://eutils.ncbi.nlm.nih.gov/entrez/eutils/efetch.fcgi?db=<db>&id=<id>&email=.. (or doi=<DOI>
in place of id) answers the record's XML. Computed from the data store DIR/eutils.ncbi.nlm.nih.gov/:
<db>/<id>.xml holds each record; <db>/doi.tsv (lines "doi<TAB>id") maps DOIs to IDs. An unknown ID
or DOI is answered with efetch's error XML.
"""
import os

HOSTS = ["eutils.ncbi.nlm.nih.gov"]


def handle(req):
    if not req.path.endswith("/efetch.fcgi"):
        return 404, {}, "Not found"
    db = req.query.get("db", ["pubmed"])[0]
    folder = os.path.join(req.store, os.path.basename(db))
    rid = req.query.get("id", [""])[0].strip()
    doi = req.query.get("doi", [""])[0].strip().lower()
    if not rid and doi and os.path.isfile(os.path.join(folder, "doi.tsv")):
        for line in open(os.path.join(folder, "doi.tsv"), encoding="utf-8"):
            f = line.rstrip("\r\n").split("\t")
            if len(f) > 1 and f[0].strip().lower() == doi:
                rid = f[1].strip()
    path = os.path.join(folder, os.path.basename(rid) + ".xml")
    if rid and os.path.isfile(path):
        return 200, {"Content-Type": "text/xml; charset=UTF-8"}, open(path, "rb").read()
    return 200, {"Content-Type": "text/xml; charset=UTF-8"}, "<eFetchResult><ERROR>Empty id list - nothing todo</ERROR></eFetchResult>"
