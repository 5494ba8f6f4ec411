"""Stand-in for the URL expansion services that FileDownload.s_ConvertShortURL asks (expandurl.appspot.com,
api.longurl.org, api.unshort.tk). Each follows the short URL's redirects as the stand-in web's pages
handler answers them (the lines of DIR/<host>/_redirects.txt, up to 10 hops) and answers in its service's
format: expandurl JSON with end_url and urls, longurl XML with long-url, unshort JSON with resolvedURL."""
import json, os, urllib.parse

HOSTS = ["expandurl.appspot.com", "api.longurl.org", "api.unshort.tk"]


def redirects_of(url, root):
    urls = [url]
    for _ in range(10):
        parts = urllib.parse.urlsplit(urls[-1])
        table = os.path.join(root, (parts.hostname or "").lower(), "_redirects.txt")
        if not parts.hostname or not os.path.isfile(table):
            break
        wanted = [parts.path + "?" + parts.query] if parts.query else []
        wanted.append(parts.path or "/")
        target = None
        with open(table, encoding="utf-8") as f:
            lines = [l.rstrip("\r\n").split("\t") for l in f]
        for w in wanted:
            target = next((l[1] for l in lines if len(l) >= 2 and l[0] == w), None)
            if target:
                break
        if not target:
            break
        urls.append(urllib.parse.urljoin(urls[-1], target))
    return urls


def handle(req):
    root = os.path.dirname(req.store.rstrip("/"))
    if req.host == "api.unshort.tk":
        short = urllib.parse.urlsplit(req.url).query.partition("u=")[2]
    else:
        short = req.query.get("url", [""])[0]
    urls = redirects_of(short, root)
    if req.host == "expandurl.appspot.com":
        body = json.dumps({"status": "OK", "start_url": short, "end_url": urls[-1], "redirects": len(urls) - 1, "urls": urls})
        return 200, {"Content-Type": "text/javascript; charset=utf-8"}, body.replace("/", "\\/")
    if req.host == "api.longurl.org":
        body = '<?xml version="1.0"?>\n<response>\n<long-url><![CDATA[%s]]></long-url>\n</response>\n' % urls[-1]
        return 200, {"Content-Type": "text/xml; charset=utf-8"}, body
    return 200, {"Content-Type": "text/html; charset=utf-8"}, json.dumps({"resolvedURL": urls[-1]}, separators=(",", ":")).replace("/", "\\/")
