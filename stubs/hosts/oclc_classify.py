"""Stand-in for the OCLC Classify service that the ISBN classes job calls (there is no internet here):
GET http://classify.oclc.org/classify2/Classify?isbn=N&summary=true, answered with a classify XML
whose <ddc> and <lcc> blocks each hold one <mostPopular holdings=".." nsfa=".." sfa=".."/>.

Computed from the data store DIR/classify.oclc.org/books.tsv: lines
"isbn<TAB>ddc sfa<TAB>ddc nsfa<TAB>lcc sfa<TAB>lcc nsfa<TAB>holdings". ISBNs are compared as numbers
(the job sends them without leading zeros). An ISBN not in the store gets response code 102 (no input
found) with no classes.
"""
import os
from xml.sax.saxutils import quoteattr

HOSTS = ["classify.oclc.org"]


def handle(req):
    if req.path != "/classify2/Classify":
        return 404, {"Content-Type": "text/plain"}, "Not Found"
    isbn = (req.query.get("isbn") or [""])[0].strip()
    row = None
    store = os.path.join(req.store, "books.tsv")
    if os.path.isfile(store) and isbn.isdigit():
        with open(store, encoding="utf-8") as f:
            for line in f:
                p = line.rstrip("\r\n").split("\t")
                if p[0].strip().isdigit() and int(p[0]) == int(isbn):
                    row = (p + [""] * 6)[:6]
                    break
    xml = '<?xml version="1.0" encoding="UTF-8"?>\n<classify xmlns="http://classify.oclc.org">\n'
    if row is None:
        xml += '<response code="102"/>\n'
    else:
        held = row[5] or "1"
        xml += '<response code="0"/>\n<input type="isbn">%s</input>\n' % isbn
        xml += '<recommendations>\n<ddc><mostPopular holdings=%s nsfa=%s sfa=%s/></ddc>\n' % (
            quoteattr(held), quoteattr(row[2]), quoteattr(row[1]))
        xml += '<lcc><mostPopular holdings=%s nsfa=%s sfa=%s/></lcc>\n</recommendations>\n' % (
            quoteattr(held), quoteattr(row[4]), quoteattr(row[3]))
    xml += '</classify>\n'
    return 200, {"Content-Type": "text/xml; charset=utf-8"}, xml
