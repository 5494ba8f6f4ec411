"""Stand-in for the web search APIs that the search runs call (there is no internet here): the Bing Web
Search API v7 (api.cognitive.microsoft.com, Cognitive Services key), the Azure Datamarket Bing API
(api.datamarket.azure.com, Atom feed, Basic authentication after a 401 challenge), the Google Custom Search
JSON API (www.googleapis.com/customsearch/v1) and Gigablast (www.gigablast.com/search, JSON). An Azure
request to /Bing/Search/News is a news search: its entries hold Url, Title, Snippet, Source (the page's host)
and Date (the page file's time), News.Count to a page. A store file fail.txt of HTTP status codes, one a
line, fails the next Azure requests with them in turn, taking off each code as it is used.

All four answer from one small search index over the stand-in web's pages: the files that the pages
handler serves, DIR/<host>/<path> (.html, .htm, .txt), each page known as http://<host>/<path>. A query's
words and "quoted phrases" must all occur in the page's title, text or URL (case-insensitive, as words);
-word and -"phrase" exclude; site:host[/path] keeps and -site: drops pages of that host (or its
subdomains); other operators (filetype:, inurl: ...) are ignored. Hit counts are the number of matching
pages, and the results are paged as each API pages them. Any non-empty key is accepted.
"""
import html, json, os, re, urllib.parse

HOSTS = ["api.cognitive.microsoft.com", "api.bing.microsoft.com", "api.datamarket.azure.com",
         "www.googleapis.com", "www.gigablast.com", "gigablast.com"]

WORD = re.compile(r"[^\W_]+", re.UNICODE)


def _pages(root):
    """Every page of the stand-in web: (url, host, path, title, text)."""
    found = []
    for host in sorted(os.listdir(root)):
        folder = os.path.join(root, host)
        if host in HOSTS or not os.path.isdir(folder):
            continue
        for base, dirs, files in os.walk(folder):
            dirs.sort()
            for name in sorted(files):
                if os.path.splitext(name)[1].lower() not in (".html", ".htm", ".txt"):
                    continue
                full = os.path.join(base, name)
                rel = os.path.relpath(full, folder).replace(os.sep, "/")
                if name.lower() in ("index.html", "index.htm"):
                    rel = rel[:-len(name)]
                with open(full, encoding="utf-8", errors="replace") as f:
                    raw = f.read()
                m = re.search(r"<title[^>]*>(.*?)</title>", raw, re.S | re.I)
                title = html.unescape(re.sub(r"\s+", " ", m.group(1)).strip()) if m else rel
                body = re.sub(r"<(script|style)[^>]*>.*?</\1>", " ", raw, flags=re.S | re.I)
                body = re.sub(r"<title[^>]*>.*?</title>", " ", body, flags=re.S | re.I)
                text = html.unescape(re.sub(r"\s+", " ", re.sub(r"<[^>]+>", " ", body))).strip()
                found.append(("http://%s/%s" % (host, rel), host.lower(), "/" + rel, title, text))
    return found


def _parse(query):
    """The query's terms: (include, exclude, sites, not_sites), each phrase as a tuple of words."""
    include, exclude, sites, not_sites = [], [], [], []
    for m in re.finditer(r'(-?)(?:([A-Za-z]+):)?(?:"([^"]*)"|(\S+))', query):
        neg, op, phrase, word = m.group(1), (m.group(2) or "").lower(), m.group(3), m.group(4)
        value = phrase if phrase is not None else word
        if op == "site":
            site = value.lower().replace("http://", "").replace("https://", "").strip("/")
            (not_sites if neg else sites).append(site)
            continue
        if op:
            continue
        words = tuple(w.lower() for w in WORD.findall(value or ""))
        if words:
            (exclude if neg else include).append(words)
    return include, exclude, sites, not_sites


def _contains(words, phrase):
    n = len(phrase)
    return any(tuple(words[i:i + n]) == phrase for i in range(len(words) - n + 1))


def _on_site(host, path, site):
    shost, _, spath = site.partition("/")
    if not (host == shost or host.endswith("." + shost)):
        return False
    return not spath or path.lstrip("/").startswith(spath)


def search(req, query):
    """The pages matching the query, in a fixed order: (url, title, snippet)."""
    root = os.path.dirname(req.store)
    include, exclude, sites, not_sites = _parse(query)
    hits = []
    for url, host, path, title, text in _pages(root) if os.path.isdir(root) else []:
        words = [w.lower() for w in WORD.findall(" ".join((title, text, url)))]
        if not include and not sites:
            continue
        if not all(_contains(words, p) for p in include) or any(_contains(words, p) for p in exclude):
            continue
        if sites and not any(_on_site(host, path, s) for s in sites):
            continue
        if any(_on_site(host, path, s) for s in not_sites):
            continue
        hits.append((url, title, _snippet(text, include)))
    return hits


def _snippet(text, include):
    low = text.lower()
    at = min([low.find(p[0]) for p in include if low.find(p[0]) >= 0] or [0])
    start = max(0, at - 60)
    return ("..." if start else "") + text[start:start + 160].strip()


def _int(query, name, default):
    try:
        return int(query.get(name, [default])[0])
    except ValueError:
        return default


def _json(status, obj, headers=None):
    h = {"Content-Type": "application/json; charset=utf-8"}
    h.update(headers or {})
    return status, h, json.dumps(obj, ensure_ascii=False, separators=(",", ":"))


def bing_v7(req):
    key = req.headers.get("Ocp-Apim-Subscription-Key") or req.headers.get("ocp-apim-subscription-key") or ""
    if not key.strip():
        return _json(401, {"error": {"code": "401", "message": "Access denied due to invalid subscription key."}})
    q = req.query.get("q", [""])[0]
    if not q.strip():
        return _json(400, {"_type": "ErrorResponse", "errors": [{"code": "InvalidRequest", "message": "Query is missing."}]})
    offset, count = _int(req.query, "offset", 0), min(_int(req.query, "count", 10), 50)
    hits = search(req, q)
    rows = [{"id": "https://api.cognitive.microsoft.com/api/v7/#WebPages.%d" % (offset + i), "name": t, "url": u,
             "displayUrl": u.split("://", 1)[1], "snippet": s} for i, (u, t, s) in enumerate(hits[offset:offset + count])]
    reply = {"_type": "SearchResponse", "queryContext": {"originalQuery": q}}
    if hits:
        reply["webPages"] = {"webSearchUrl": "https://www.bing.com/search?q=" + urllib.parse.quote(q),
                             "totalEstimatedMatches": len(hits), "value": rows}
    client = req.headers.get("X-MSEdge-ClientID") or "standin-%08x" % (hash(key) & 0xffffffff)
    return _json(200, reply, {"X-MSEdge-ClientID": client})


def google_cse(req):
    key, cx = req.query.get("key", [""])[0], req.query.get("cx", [""])[0]
    if not key.strip():
        return _json(400, {"error": {"code": 400, "message": "API key not valid. Please pass a valid API key."}})
    if not cx.strip():
        return _json(400, {"error": {"code": 400, "message": "Invalid Value"}})
    q = req.query.get("q", [""])[0]
    start, num = _int(req.query, "start", 1), _int(req.query, "num", 10)
    if num < 1 or num > 10 or start < 1 or start + num > 101:
        return _json(400, {"error": {"code": 400, "message": "Invalid Value"}})
    hits = search(req, q)
    reply = {"kind": "customsearch#search", "queries": {"request": [{"searchTerms": q, "startIndex": start}]},
             "searchInformation": {"totalResults": str(len(hits)), "formattedTotalResults": format(len(hits), ",")}}
    page = hits[start - 1:start - 1 + num]
    if page:
        reply["items"] = [{"kind": "customsearch#result", "title": t, "link": u, "displayLink": u.split("/")[2],
                           "snippet": s} for u, t, s in page]
    return _json(200, reply)


def gigablast(req):
    q = req.query.get("q", [""])[0]
    n, s = _int(req.query, "n", 10), _int(req.query, "s", 0)
    hits = search(req, q)

    def plain(v):  # the program reads each value up to the next double quote, unescaped
        return v.replace('"', "'").replace("\\", "/")
    results = ",".join('{"title":"%s","sum":"%s","url":"%s"}' % (plain(t), plain(sn), plain(u))
                       for u, t, sn in hits[s:s + n])
    body = '{"response":{"hits":%d,"moreResultsFollow":%d,"results":[%s]}}' % (
        len(hits), 1 if s + n < len(hits) else 0, results)
    return 200, {"Content-Type": "application/json; charset=utf-8"}, body


def azure_bing(req):
    auth = req.headers.get("Authorization") or req.headers.get("authorization") or ""
    if not auth.startswith("Basic ") or not auth[6:].strip():
        return 401, {"WWW-Authenticate": 'Basic realm=""', "Content-Type": "text/plain"}, "The authorization type you provided is not supported."
    code = req.fail_code()
    if code:
        return code, {"Content-Type": "text/plain"}, "Service Unavailable"
    q = req.query.get("Query", [""])[0].strip("'")
    news = req.path.rstrip("/").lower() == "/bing/search/news"
    skip, top = _int(req.query, "$skip", 0), _int(req.query, "News.Count" if news else "$top", 15 if news else 50)
    hits = search(req, q)
    esc = html.escape
    if news:
        root = os.path.dirname(req.store)
        entries = "".join(
            '<entry><content type="application/xml"><m:properties><d:Title m:type="Edm.String">%s</d:Title>'
            '<d:Url m:type="Edm.String">%s</d:Url><d:Source m:type="Edm.String">%s</d:Source><d:Snippet m:type="Edm.String">%s</d:Snippet>'
            '<d:Date m:type="Edm.DateTime">%s</d:Date></m:properties></content></entry>'
            % (esc(t), esc(u), esc(u.split("/")[2]), esc(s), _file_date(root, u))
            for u, t, s in hits[skip:skip + top])
    else:
        entries = "".join(
            '<entry><id>%s</id><title type="text">WebResult</title><content type="application/xml"><m:properties>'
            '<d:ID m:type="Edm.Guid">%08d-0000-0000-0000-000000000000</d:ID><d:Title m:type="Edm.String">%s</d:Title>'
            '<d:Description m:type="Edm.String">%s</d:Description><d:DisplayUrl m:type="Edm.String">%s</d:DisplayUrl>'
            '<d:Url m:type="Edm.String">%s</d:Url></m:properties></content></entry>'
            % (esc(req.url), skip + i, esc(t), esc(s), esc(u.split("://", 1)[1]), esc(u))
            for i, (u, t, s) in enumerate(hits[skip:skip + top]))
    nxt = ""
    if skip + top < len(hits):
        parts = urllib.parse.urlsplit(req.url)
        query = [(k, v) for k, v in urllib.parse.parse_qsl(parts.query, keep_blank_values=True) if k != "$skip"]
        query.append(("$skip", str(skip + top)))
        href = urllib.parse.urlunsplit(parts._replace(query=urllib.parse.urlencode(query, quote_via=urllib.parse.quote, safe="$")))
        nxt = '<link rel="next" href="%s"/>' % esc(href)
    body = ('<?xml version="1.0" encoding="utf-8"?><feed xml:base="%s" xmlns:d="http://schemas.microsoft.com/ado/2007/08/dataservices" '
            'xmlns:m="http://schemas.microsoft.com/ado/2007/08/dataservices/metadata" xmlns="http://www.w3.org/2005/Atom">'
            '<title type="text">Web</title><id>%s</id>%s%s</feed>') % (esc(req.url), esc(req.url), entries, nxt)
    return 200, {"Content-Type": "application/atom+xml; charset=utf-8"}, body


def _file_date(root, url):
    """The time of the page file of a stand-in web URL, as the news search's Date."""
    host, _, path = url.split("://", 1)[1].partition("/")
    full = os.path.join(root, host, path)
    if os.path.isdir(full):
        full = os.path.join(full, "index.html" if os.path.isfile(os.path.join(full, "index.html")) else "index.htm")
    import datetime
    return datetime.datetime.utcfromtimestamp(os.path.getmtime(full)).strftime("%Y-%m-%dT%H:%M:%SZ")


def handle(req):
    host, path = req.host.lower(), req.path
    if host in ("api.cognitive.microsoft.com", "api.bing.microsoft.com") and re.match(r"^/bing(customsearch)?/v7\.0/search/?$", path):
        return bing_v7(req)
    if host == "www.googleapis.com" and path.rstrip("/") == "/customsearch/v1":
        return google_cse(req)
    if host in ("www.gigablast.com", "gigablast.com") and path.rstrip("/") == "/search":
        return gigablast(req)
    if host == "api.datamarket.azure.com" and path.rstrip("/").lower() in ("/bing/searchweb/web", "/bing/search/news"):
        return azure_bing(req)
    import __main__  # other paths of these hosts are pages of the stand-in web
    if hasattr(__main__, "pages"):
        return __main__.pages(req)
    return 404, {"Content-Type": "text/plain"}, "Not Found: " + path
