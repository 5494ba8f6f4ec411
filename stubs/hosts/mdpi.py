"""Stand-in for the MDPI journal website (www.mdpi.com), which can't be reached here: the pages that a
journal crawl walks through, made from the data store's articles.tsv, one article a line:
journal-name<TAB>ISSN<TAB>volume<TAB>issue<TAB>number<TAB>type<TAB>title<TAB>authors (;-separated)<TAB>year

/journal/<name>              journal home page: a journal-browser-volumes block linking each volume
/<ISSN>/<volume>             volume page: an issue-cover block linking each issue
/<ISSN>/<volume>/<issue>     issue page: each item's type label and title link
/<ISSN>/<volume>/<issue>/<n> article page: citation meta tags (journal, title, authors, date, DOI, URL)
Other paths are the pages handler's: files under the store, as for any host.
"""
import html, os

HOSTS = ["www.mdpi.com", "mdpi.com"]


def _articles(store):
    path = os.path.join(store, "articles.tsv")
    rows = []
    if os.path.isfile(path):
        with open(path, encoding="utf-8") as f:
            for line in f:
                parts = line.rstrip("\r\n").split("\t")
                if len(parts) >= 9:
                    rows.append(parts[:9])
    return rows


def _page(title, body):
    return 200, {"Content-Type": "text/html; charset=utf-8"}, \
        "<!DOCTYPE html>\n<html><head><title>%s</title></head>\n<body>\n%s\n</body></html>\n" % (html.escape(title), body)


def handle(req):
    rows = _articles(req.store)
    parts = [p for p in req.path.split("/") if p]
    if len(parts) == 2 and parts[0] == "journal":
        mine = [r for r in rows if r[0].lower() == parts[1].lower()]
        if mine:
            issn = mine[0][1]
            volumes = sorted({int(r[2]) for r in mine})
            links = "\n".join('<a href="/%s/%d">Volume %d</a>' % (issn, v, v) for v in volumes)
            return _page(mine[0][0], '<div class="journal-browser-volumes">\n%s\n</div>' % links)
    elif 2 <= len(parts) <= 4:
        mine = [r for r in rows if r[1] == parts[0] and r[2] == parts[1]]
        if len(parts) == 2 and mine:
            issues = sorted({int(r[3]) for r in mine})
            covers = "\n".join('<div class="issue-cover">\n<a href=/%s/%s/%d style="display:block">Issue %d</a>\n</div>'
                               % (parts[0], parts[1], i, i) for i in issues)
            return _page("Volume " + parts[1], "<h1>Volume %s</h1>\n%s" % (parts[1], covers))
        mine = [r for r in mine if len(parts) > 2 and r[3] == parts[2]]
        if len(parts) == 3 and mine:
            items = "\n".join('<div class="article-item"><span class="label articletype">%s</span>\n'
                              '<a class="title-link" href="/%s/%s/%s/%s">%s</a></div>'
                              % (html.escape(r[5]), r[1], r[2], r[3], r[4], html.escape(r[6])) for r in mine)
            return _page("Volume %s, Issue %s" % (parts[1], parts[2]), "<h1>Volume %s, Issue %s</h1>\n%s" % (parts[1], parts[2], items))
        mine = [r for r in mine if len(parts) > 3 and r[4] == parts[3]]
        if len(parts) == 4 and mine:
            r = mine[0]
            url = "https://www.mdpi.com/%s/%s/%s/%s" % (r[1], r[2], r[3], r[4])
            doi = "10.3390/%s%s%02d%04d" % (r[0][:2].lower(), r[2], int(r[3]), int(r[4]))
            meta = ['<meta name="citation_journal_title" content="%s">' % html.escape(r[0]),
                    '<meta property="og:title" content="%s" />' % html.escape(r[6]),
                    '<meta name="dc.type" content="%s">' % html.escape(r[5]),
                    '<meta name="citation_publication_date" content="%s">' % r[8],
                    '<meta name="citation_doi" content="%s">' % doi,
                    '<meta name="citation_abstract_html_url" content="%s">' % url]
            meta += ['<meta name="citation_author" content="%s">' % html.escape(a.strip()) for a in r[7].split(";") if a.strip()]
            return _page(r[6], "\n".join(meta) + "\n<h1>%s</h1>" % html.escape(r[6]))
    import __main__
    return __main__.pages(req)
