"""Stand-in for the short-URL services and the URL expander APIs that the short-URL expander
(ResultsFilesProcessing.s_ExpandShortURLs through FileDownload.s_ConvertShortURL) calls, as there is no
internet here.

Data store: for each short-URL host, DIR/<host>/urls.txt holds lines "path<TAB>long URL" (path such as
/abc). The long URL may itself be a short URL of another host, making a chain.
- The short-URL hosts (t.co, bit.ly, ...) answer a known path with a real redirect (301, Location: the
  long URL) and an unknown one with 404.
- expandurl.appspot.com/expand?url=U answers JSON with end_url, the end of U's chain of redirects;
- api.longurl.org/v2/expand?url=U answers XML with <long-url><![CDATA[end]]></long-url>;
- api.unshort.tk/index.php?u=U answers JSON {"resolvedURL":"end"}.
A URL that is not in the store has no expansion (empty end_url / long-url / resolvedURL).
The JSON goes out as text/javascript: the program's download layer (WebPageAndLinks) keeps only bodies
whose Content-Type is a text type or application/xml.
"""
import json, os, urllib.parse

SHORT_HOSTS = ["t.co", "bit.ly", "goo.gl", "ow.ly", "tinyurl.com", "buff.ly", "dlvr.it", "fb.me", "is.gd"]
HOSTS = SHORT_HOSTS + ["expandurl.appspot.com", "api.longurl.org", "api.unshort.tk"]
JS = "text/javascript; charset=utf-8"


def _target(root, url):
    """The long URL that one short URL redirects to, from the store of its host; None if unknown."""
    parts = urllib.parse.urlsplit(url.strip())
    host = (parts.hostname or "").lower()
    store = os.path.join(root, host, "urls.txt")
    if host not in SHORT_HOSTS or not os.path.isfile(store):
        return None
    with open(store, encoding="utf-8") as f:
        for line in f:
            cells = line.rstrip("\r\n").split("\t")
            if len(cells) >= 2 and cells[0] == (parts.path or "/"):
                return cells[1]
    return None


def _end(root, url):
    """Follows the chain of redirects (at most 10); "" when the first URL is not a known short URL."""
    chain = [url]
    while len(chain) <= 10:
        nxt = _target(root, chain[-1])
        if nxt is None:
            break
        chain.append(nxt)
    return chain[-1] if len(chain) > 1 else "", chain


def handle(req):
    root = os.path.dirname(req.store)
    if req.host in SHORT_HOSTS:
        target = _target(root, req.url)
        if target is None:
            return 404, {"Content-Type": "text/html; charset=utf-8"}, "<html><body>Not Found</body></html>"
        return 301, {"Location": target, "Content-Type": "text/html; charset=utf-8"}, \
            '<html><body><a href="%s">moved here</a></body></html>' % target
    url = (req.query.get("u") or req.query.get("url") or [""])[0]
    end, chain = _end(root, url)
    if req.host == "api.longurl.org":
        return 200, {"Content-Type": "text/xml; charset=utf-8"}, \
            '<?xml version="1.0"?>\n<response>\n<long-url><![CDATA[%s]]></long-url>\n</response>' % end
    if req.host == "api.unshort.tk":
        return 200, {"Content-Type": JS}, json.dumps({"resolvedURL": end}, separators=(",", ":"))
    body = {"status": "OK" if end else "InvalidURL", "start_url": url, "end_url": end,
            "redirects": len(chain) - 1, "urls": chain}
    return 200, {"Content-Type": JS}, json.dumps(body)
