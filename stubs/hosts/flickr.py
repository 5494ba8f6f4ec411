"""Stand-in for the Flickr REST API (there is no internet here): api.flickr.com/services/rest/ with
method=flickr.photos.search (text, per_page, page) and method=flickr.photos.getInfo (photo_id), XML.

Answers are computed from the data store DIR/api.flickr.com/photos.json: a list of photos, each an object
with "id", "owner" {nsid, username, realname, location}, "title", "description", "tags" (list), and
optionally license, views, media, secret, rotation, originalformat, comments, "dates" {posted, taken,
takengranularity, lastupdate}, "notes" (list), "urls" (list). A search matches the photos whose title,
description or tags hold every word of text (case-insensitive), paged by per_page; getInfo describes one
photo. An unknown photo or method answers Flickr's stat="fail" error.
"""
import json, os
from xml.sax.saxutils import escape, quoteattr

HOSTS = ["api.flickr.com", "www.flickr.com"]
XML = {"Content-Type": "text/xml; charset=utf-8"}


def attrs(d, names):
    return "".join(" %s=%s" % (n, quoteattr(str(d[n]))) for n in names if n in d)


def fail(code, msg):
    return 200, XML, '<?xml version="1.0" encoding="utf-8" ?>\n<rsp stat="fail">\n\t<err code="%d" msg=%s />\n</rsp>\n' % (code, quoteattr(msg))


def handle(req):
    path = os.path.join(req.store, "photos.json")
    photos = json.load(open(path, encoding="utf-8")) if os.path.isfile(path) else []
    q = {k: v[0] for k, v in req.query.items()}
    method = q.get("method", "")
    if method == "flickr.photos.search":
        words = q.get("text", "").lower().split()
        found = [p for p in photos if all(w in " ".join([p.get("title", ""), p.get("description", "")] + p.get("tags", [])).lower() for w in words)]
        per = int(q.get("per_page", "100"))
        page = int(q.get("page", "1"))
        pages = (len(found) + per - 1) // per
        rows = "".join('\t\t<photo id=%s owner=%s secret=%s server="1" farm="1" title=%s ispublic="1" isfriend="0" isfamily="0" />\n'
                       % (quoteattr(p["id"]), quoteattr(p["owner"]["nsid"]), quoteattr(p.get("secret", "s")), quoteattr(p.get("title", "")))
                       for p in found[(page - 1) * per:page * per])
        return 200, XML, ('<?xml version="1.0" encoding="utf-8" ?>\n<rsp stat="ok">\n\t<photos page="%d" pages="%d" perpage="%d" total="%d">\n%s\t</photos>\n</rsp>\n'
                          % (page, pages, per, len(found), rows))
    if method == "flickr.photos.getInfo":
        for p in photos:
            if p["id"] == q.get("photo_id"):
                body = ['<?xml version="1.0" encoding="utf-8" ?>\n<rsp stat="ok">\n<photo',
                        attrs(dict(p, license=p.get("license", "0"), views=p.get("views", "0"), media=p.get("media", "photo")),
                              ["id", "secret", "license", "rotation", "originalformat", "isfavorite", "originalsecret", "views", "media"]), ">\n",
                        "\t<owner%s />\n" % attrs(p["owner"], ["nsid", "username", "realname", "location"]),
                        "\t<title>%s</title>\n\t<description>%s</description>\n" % (escape(p.get("title", "")), escape(p.get("description", ""))),
                        "\t<dates%s />\n" % attrs(p.get("dates", {}), ["posted", "taken", "takengranularity", "lastupdate"]),
                        '\t<editability cancomment="0" canaddmeta="0" />\n\t<publiceditability cancomment="1" canaddmeta="0" />\n',
                        "\t<comments>%s</comments>\n" % p.get("comments", 0),
                        "\t<notes>%s</notes>\n" % "".join("<note>%s</note>" % escape(n) for n in p.get("notes", [])),
                        "\t<tags>%s</tags>\n" % "".join('<tag raw=%s>%s</tag>' % (quoteattr(t), escape(t.lower())) for t in p.get("tags", [])),
                        "\t<urls>%s</urls>\n" % "".join('<url type="photopage">%s</url>' % escape(u) for u in p.get("urls", [])),
                        "</photo>\n</rsp>\n"]
                return 200, XML, "".join(body)
        return fail(1, "Photo not found")
    return fail(112, "Method \"%s\" not found" % method)
