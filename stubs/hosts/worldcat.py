"""Stand-in for the two WorldCat services that the WorldCat jobs call (there is no internet here):
- http://xisbn.worldcat.org/webservices/xid/isbn/<ISBN>?method=getMetadata&format=xml&fl=*&id=<user>:
  an <rsp stat="ok"> holding <isbn oclcnum=".." lccn=".." form=".." year=".." lang=".." ed=".."
  title=".." author=".." publisher=".." city=".." url="..">ISBN</isbn>, or stat="unknownId";
- http://www.worldcat.org/webservices/catalog/content/libraries/isbn/<ISBN>?...&maximumLibraries=M
  [&startLibrary=S]&wskey=<key>: <holdings> with one <holding> element a library, at most M from S
  (1-based); an empty wskey is answered 400.
Computed from the data stores DIR/xisbn.worldcat.org/books.tsv (lines "isbn<TAB>oclcnum<TAB>lccn<TAB>
form<TAB>year<TAB>lang<TAB>ed<TAB>title<TAB>author<TAB>publisher<TAB>city<TAB>url") and
DIR/www.worldcat.org/holdings.tsv (lines "isbn<TAB>library name", one a holding). ISBNs are compared
without hyphens and spaces.
"""
import os
from xml.sax.saxutils import escape, quoteattr

HOSTS = ["xisbn.worldcat.org", "www.worldcat.org"]
FIELDS = ["oclcnum", "lccn", "form", "year", "lang", "ed", "title", "author", "publisher", "city", "url"]
XML = {"Content-Type": "text/xml; charset=utf-8"}


def norm(isbn):
    return isbn.replace("-", "").replace(" ", "").strip()


def rows(store, name):
    path = os.path.join(store, name)
    if not os.path.isfile(path):
        return []
    with open(path, encoding="utf-8") as f:
        return [line.rstrip("\r\n").split("\t") for line in f if line.strip()]


def handle(req):
    if req.host == "xisbn.worldcat.org" and req.path.startswith("/webservices/xid/isbn/"):
        isbn = norm(req.path.rsplit("/", 1)[1])
        for r in rows(req.store, "books.tsv"):
            if norm(r[0]) == isbn:
                r = (r + [""] * 12)[:12]
                attrs = " ".join("%s=%s" % (k, quoteattr(v)) for k, v in zip(FIELDS, r[1:]))
                return 200, XML, '<?xml version="1.0" encoding="UTF-8"?>\n<rsp stat="ok">\n<isbn %s>%s</isbn>\n</rsp>\n' % (attrs, escape(isbn))
        return 200, XML, '<?xml version="1.0" encoding="UTF-8"?>\n<rsp stat="unknownId"/>\n'
    if req.host == "www.worldcat.org" and req.path.startswith("/webservices/catalog/content/libraries/isbn/"):
        if not (req.query.get("wskey") or [""])[0]:
            return 400, XML, "<diagnostics><diagnostic><message>wskey missing</message></diagnostic></diagnostics>"
        isbn = norm(req.path.rsplit("/", 1)[1])
        libs = [r[1] for r in rows(req.store, "holdings.tsv") if len(r) > 1 and norm(r[0]) == isbn]
        start = int((req.query.get("startLibrary") or ["1"])[0])
        most = int((req.query.get("maximumLibraries") or ["10"])[0])
        page = libs[start - 1:start - 1 + most]
        body = "".join("<holding><physicalLocation>%s</physicalLocation></holding>\n" % escape(n) for n in page)
        return 200, XML, '<?xml version="1.0" encoding="UTF-8"?>\n<holdings>\n%s</holdings>\n' % body
    return 404, {"Content-Type": "text/plain"}, "Not Found"
