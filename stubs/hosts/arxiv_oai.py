"""Stand-in for arXiv's OAI-PMH endpoint (export.arxiv.org/oai2) that the arXiv harvesting job calls
(there is no internet here): GET /oai2?verb=ListRecords&metadataPrefix=arXivRaw[&from=&until=&set=]
answers the records as OAI-PMH XML, each with its header (identifier, datestamp, setSpec) and arXivRaw
metadata (id, submitter, version with date and size, title, authors, categories, comments, journal-ref,
doi, license, abstract), a page at a time; a page that is not the last ends with a resumptionToken, which
/oai2?verb=ListRecords&resumptionToken=T continues. Another metadataPrefix gets the error
cannotDisseminateFormat, no matching record noRecordsMatch.

Computed from the data store DIR/export.arxiv.org/records.tsv: a header line naming the columns (id,
datestamp, setSpec, submitter, date, size, title, authors, categories, comments, journal-ref, doi,
license, abstract), then one record a line; DIR/export.arxiv.org/page_size.txt sets the records a page
(default 1000).
"""
import os
from xml.sax.saxutils import escape

HOSTS = ["export.arxiv.org"]
RAW = ["title", "authors", "categories", "comments", "journal-ref", "doi", "license", "abstract"]


def oai(body):
    return 200, {"Content-Type": "text/xml; charset=utf-8"}, (
        '<?xml version="1.0" encoding="UTF-8"?>\n<OAI-PMH xmlns="http://www.openarchives.org/OAI/2.0/">'
        '<responseDate>2020-01-01T00:00:00Z</responseDate>' + body + '</OAI-PMH>')


def handle(req):
    q = {k: v[0] for k, v in req.query.items()}
    if q.get("verb") != "ListRecords":
        return oai('<error code="badVerb">Illegal OAI verb</error>')
    token = q.get("resumptionToken", "")
    if token:
        prefix, frm, until, st, start = (token.split("|") + [""] * 5)[:5]
    else:
        prefix, frm, until, st, start = q.get("metadataPrefix", ""), q.get("from", ""), q.get("until", ""), q.get("set", ""), "0"
    if prefix != "arXivRaw":
        return oai('<error code="cannotDisseminateFormat">Unknown metadata format</error>')
    path = os.path.join(req.store, "records.tsv")
    lines = open(path, encoding="utf-8").read().splitlines() if os.path.isfile(path) else []
    head = lines[0].split("\t") if lines else []
    recs = [dict(zip(head, l.split("\t"))) for l in lines[1:] if l.strip()]
    recs = [r for r in recs if (not frm or r.get("datestamp", "") >= frm) and (not until or r.get("datestamp", "") <= until)
            and (not st or r.get("setSpec", "").startswith(st))]
    if not recs:
        return oai('<error code="noRecordsMatch">No records</error>')
    size_file = os.path.join(req.store, "page_size.txt")
    size = int(open(size_file).read().strip()) if os.path.isfile(size_file) else 1000
    first = int(start or 0)
    out = []
    for r in recs[first:first + size]:
        e = {k: escape(v) for k, v in r.items()}
        out.append('<record><header><identifier>oai:arXiv.org:%s</identifier><datestamp>%s</datestamp><setSpec>%s</setSpec></header>'
                   '<metadata><arXivRaw xmlns="http://arxiv.org/OAI/arXivRaw/"><id>%s</id><submitter>%s</submitter>'
                   '<version version="v1"><date>%s</date><size>%s</size></version>%s</arXivRaw></metadata></record>'
                   % (e.get("id", ""), e.get("datestamp", ""), e.get("setSpec", ""), e.get("id", ""), e.get("submitter", ""),
                      e.get("date", ""), e.get("size", ""), "".join("<%s>%s</%s>" % (k, e[k], k) for k in RAW if e.get(k))))
    nxt = first + size
    tok = "|".join([prefix, frm, until, st, str(nxt)]) if nxt < len(recs) else ""
    return oai('<request verb="ListRecords">http://export.arxiv.org/oai2</request><ListRecords>' + "".join(out) +
               '<resumptionToken cursor="%d" completeListSize="%d">%s</resumptionToken></ListRecords>' % (first, len(recs), escape(tok)))
