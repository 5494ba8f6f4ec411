"""Stand-in for the YouTube Data API v3 (www.googleapis.com/youtube/v3: search, videos, channels,
subscriptions, commentThreads), the timed-text captions page (www.youtube.com/api/timedtext) and the
older v2 Atom feeds (gdata.youtube.com/feeds/api: videos search, a video, its comments, a user's
profile and subscriptions), as there is no internet here. Answers are computed from the data store
PELNEREL_WEB_ROOT/www.googleapis.com/youtube.json that the test or the run writes:
{"videos": [{"id", "channelId", "channelTitle", "title", "description", "publishedAt", "categoryId",
  "duration", "viewCount", "likeCount", "dislikeCount", "commentCount", "topicIds": [...],
  "captions": ["line", ...]}],
 "channels": [{"id", "username", "title", "viewCount", "subscriberCount", "videoCount",
  "subscriptions": [{"channelId", "title", "description", "publishedAt"}],
  v2 profiles also: "firstName", "lastName", "location", "publishedAt", "videoWatchCount", "lastWebAccess"}],
 "comments": [{"id", "videoId", "parentId" (for a reply), "authorDisplayName", "authorChannelUrl",
  "textDisplay", "publishedAt", "likeCount"}]}
A v2 video also reads "category" (else categoryId), "favoriteCount", "dislikeCount", "commentsAllowed"
(default true); v2 names a user by the channel's "username". Any non-empty key is accepted. Other www.googleapis.com paths go to the search engines' stand-in.
"""
import importlib.util, json, os, re, urllib.parse
from xml.sax.saxutils import escape

HOSTS = ["www.googleapis.com", "www.youtube.com", "gdata.youtube.com"]
JSON = {"Content-Type": "application/json; charset=UTF-8"}
_spec = importlib.util.spec_from_file_location("standin_host_search_engines_yt", os.path.join(os.path.dirname(__file__), "search_engines.py"))
_engines = importlib.util.module_from_spec(_spec)
_spec.loader.exec_module(_engines)


def load(req):
    path = os.path.join(os.path.dirname(req.store.rstrip("/")), "www.googleapis.com", "youtube.json")
    with open(path, encoding="utf-8") as f:
        return json.load(f)


def q(req, name, default=""):
    return req.query.get(name, [default])[0]


def error(status, reason):
    return status, JSON, json.dumps({"error": {"errors": [{"reason": reason}], "code": status, "message": reason}}, indent=2)


def page(req, items, kind, size_default="5"):
    start = int(q(req, "pageToken", "0") or 0)
    size = min(int(q(req, "maxResults", size_default)), 50 if kind != "youtube#commentThreadListResponse" else 100)
    body = {"kind": kind, "pageInfo": {"totalResults": len(items), "resultsPerPage": size}}
    if start + size < len(items):
        body["nextPageToken"] = str(start + size)
    body["items"] = items[start:start + size]
    return 200, JSON, json.dumps(body, indent=2)


def search(req, data):
    vids = data.get("videos", [])
    words = q(req, "q").lower().split()
    if words:
        vids = [v for v in vids if all(w in (v["title"] + " " + v.get("description", "")).lower() for w in words)]
    for param, field in (("videoCategoryId", "categoryId"), ("channelId", "channelId")):
        if q(req, param):
            vids = [v for v in vids if v.get(field) == q(req, param)]
    if q(req, "topicId"):
        vids = [v for v in vids if q(req, "topicId") in v.get("topicIds", [])]
    if q(req, "publishedAfter"):
        vids = [v for v in vids if v["publishedAt"] >= q(req, "publishedAfter")]
    if q(req, "publishedBefore"):
        vids = [v for v in vids if v["publishedAt"] < q(req, "publishedBefore")]
    order = q(req, "order", "relevance")
    key = {"date": lambda v: v["publishedAt"], "rating": lambda v: int(v.get("likeCount", 0)),
           "viewCount": lambda v: int(v.get("viewCount", 0))}.get(order)
    if key:
        vids = sorted(vids, key=key, reverse=True)
    items = [{"kind": "youtube#searchResult", "id": {"kind": "youtube#video", "videoId": v["id"]},
              "snippet": {"publishedAt": v["publishedAt"], "channelId": v["channelId"], "title": v["title"],
                          "description": v.get("description", ""), "channelTitle": v.get("channelTitle", "")}} for v in vids]
    return page(req, items, "youtube#searchListResponse")


def video(v, parts):
    item = {"kind": "youtube#video", "id": v["id"]}
    if "snippet" in parts:
        item["snippet"] = {"publishedAt": v["publishedAt"], "channelId": v["channelId"], "title": v["title"],
                           "description": v.get("description", ""), "channelTitle": v.get("channelTitle", ""),
                           "categoryId": v.get("categoryId", "22"), "liveBroadcastContent": "none"}
    if "contentDetails" in parts:
        item["contentDetails"] = {"duration": v.get("duration", "PT1M"), "dimension": "2d", "definition": "hd",
                                  "caption": "true" if v.get("captions") else "false", "licensedContent": False}
    if "status" in parts:
        item["status"] = {"uploadStatus": "processed", "privacyStatus": "public", "license": "youtube",
                          "embeddable": True, "publicStatsViewable": True}
    if "statistics" in parts:
        item["statistics"] = {n: str(v.get(n, 0)) for n in ("viewCount", "likeCount", "dislikeCount", "favoriteCount", "commentCount")}
    if "topicDetails" in parts and v.get("topicIds"):
        item["topicDetails"] = {"topicIds": v["topicIds"], "relevantTopicIds": v.get("relevantTopicIds", v["topicIds"])}
    return item


def comment(c):
    return {"kind": "youtube#comment", "id": c["id"],
            "snippet": {"authorDisplayName": c["authorDisplayName"], "authorChannelUrl": c.get("authorChannelUrl", ""),
                        "videoId": c["videoId"], "textDisplay": c["textDisplay"], "canRate": True,
                        "viewerRating": "none", "likeCount": int(c.get("likeCount", 0)),
                        "publishedAt": c["publishedAt"], "updatedAt": c.get("updatedAt", c["publishedAt"])}}


def comment_threads(req, data):
    vid = q(req, "videoId")
    if not any(v["id"] == vid for v in data.get("videos", [])):
        return error(404, "videoNotFound")
    comments = [c for c in data.get("comments", []) if c["videoId"] == vid]
    items = []
    for c in comments:
        if c.get("parentId"):
            continue
        replies = [r for r in comments if r.get("parentId") == c["id"]]
        thread = {"kind": "youtube#commentThread", "id": c["id"],
                  "snippet": {"videoId": vid, "topLevelComment": comment(c), "canReply": True,
                              "totalReplyCount": len(replies), "isPublic": True}}
        if replies and "replies" in q(req, "part"):
            thread["replies"] = {"comments": [comment(r) for r in replies]}
        items.append(thread)
    return page(req, items, "youtube#commentThreadListResponse", "20")


GD = "http://gdata.youtube.com/feeds/api/"
ATOM = {"Content-Type": "application/atom+xml; charset=UTF-8"}
NS = ("xmlns='http://www.w3.org/2005/Atom' xmlns:openSearch='http://a9.com/-/spec/opensearch/1.1/' "
      "xmlns:yt='http://gdata.youtube.com/schemas/2007' xmlns:gd='http://schemas.google.com/g/2005' xmlns:media='http://search.yahoo.com/mrss/'")


def x(t):
    return escape(str(t))


def v2_user(data, channel_id):
    c = next((c for c in data.get("channels", []) if c["id"] == channel_id), None)
    return c.get("username", c["id"]) if c else channel_id


def v2_seconds(d):
    m = re.fullmatch(r"PT(?:(\d+)H)?(?:(\d+)M)?(?:(\d+)S)?", d or "")
    return sum(int(n or 0) * k for n, k in zip(m.groups(), (3600, 60, 1))) if m else 0


def v2_video(data, v, root=False):
    user = v2_user(data, v["channelId"])
    ncom = v.get("commentCount", len([c for c in data.get("comments", []) if c["videoId"] == v["id"]]))
    perm = "allowed" if v.get("commentsAllowed", True) else "denied"
    cat = x(v.get("category", v.get("categoryId", "")))
    return ("<entry%s><id>tag:youtube.com,2008:video:%s</id><published>%s</published><updated>%s</updated>"
            "<category scheme='http://gdata.youtube.com/schemas/2007/categories.cat' term='%s' label='%s'/><title>%s</title>"
            "<author><name>%s</name><uri>%susers/%s</uri></author><yt:accessControl action='comment' permission='%s'/>"
            "<yt:accessControl action='rate' permission='allowed'/><gd:comments><gd:feedLink rel='http://gdata.youtube.com/schemas/2007#comments' "
            "href='%svideos/%s/comments' countHint='%d'/></gd:comments><media:group><media:description type='plain'>%s</media:description>"
            "<media:title type='plain'>%s</media:title><yt:duration seconds='%d'/><yt:uploaded>%s</yt:uploaded></media:group>"
            "<gd:rating average='5' max='5' min='1' numRaters='%d'/><yt:statistics favoriteCount='%s' viewCount='%s'/>"
            "<yt:rating numDislikes='%s' numLikes='%s'/></entry>") % (
        " " + NS if root else "", v["id"], v["publishedAt"], v.get("updatedAt", v["publishedAt"]), cat, cat, x(v["title"]),
        x(user), GD, x(user), perm, GD, v["id"], ncom, x(v.get("description", "")), x(v["title"]), v2_seconds(v.get("duration")),
        v["publishedAt"], int(v.get("likeCount", 0)) + int(v.get("dislikeCount", 0)), v.get("favoriteCount", 0),
        v.get("viewCount", 0), v.get("dislikeCount", 0), v.get("likeCount", 0))


def v2_comment(c, v1):
    """v1 (no v=2 asked) names a comment by its URL, as the in-reply-to links do; v2 by a tag."""
    name = c.get("author", c["authorDisplayName"])
    cid = ("%svideos/%s/comments/%s" % (GD, c["videoId"], x(c["id"]))) if v1 else "tag:youtube.com,2008:video:%s:comment:%s" % (c["videoId"], x(c["id"]))
    reply = ("<link rel='http://gdata.youtube.com/schemas/2007#in-reply-to' type='application/atom+xml' href='%svideos/%s/comments/%s'/>"
             % (GD, c["videoId"], c["parentId"])) if c.get("parentId") else ""
    return ("<entry><id>%s</id><published>%s</published><updated>%s</updated>"
            "<title>%s</title><content>%s</content>%s<author><name>%s</name><uri>%susers/%s</uri></author></entry>") % (
        cid, c["publishedAt"], c.get("updatedAt", c["publishedAt"]), x(c["textDisplay"][:30]),
        x(c["textDisplay"]), reply, x(name), GD, x(name))


def v2_feed(req, title, entries, size_default=25):
    start = max(int(q(req, "start-index", "1") or 1), 1)
    size = min(int(q(req, "max-results", str(size_default))), 50)
    more = ""
    if start - 1 + size < len(entries):
        nxt = dict((k, v[0]) for k, v in req.query.items())
        nxt["start-index"] = str(start + size)
        more = "<link rel='next' type='application/atom+xml' href='%s'/>" % x(req.url.split("?")[0] + "?" + urllib.parse.urlencode(nxt))
    body = ("<?xml version='1.0' encoding='UTF-8'?><feed %s><id>%s</id><updated>2014-01-01T00:00:00.000Z</updated><title>%s</title>"
            "<link rel='self' type='application/atom+xml' href='%s'/>%s<openSearch:totalResults>%d</openSearch:totalResults>"
            "<openSearch:startIndex>%d</openSearch:startIndex><openSearch:itemsPerPage>%d</openSearch:itemsPerPage>%s</feed>") % (
        NS, x(req.url.split("?")[0]), x(title), x(req.url), more, len(entries), start, size, "".join(entries[start - 1:start - 1 + size]))
    return 200, ATOM, body


def v2_not_found(what):
    return 404, {"Content-Type": "text/plain"}, what + " not found"


def feeds(req):
    data = load(req)
    parts = req.path[len("/feeds/api/"):].strip("/").split("/") if req.path.startswith("/feeds/api/") else [""]
    vids = data.get("videos", [])
    if parts == ["videos"]:
        words = q(req, "q").lower().split()
        found = [v for v in vids if all(w in (v["title"] + " " + v.get("description", "")).lower() for w in words)
                 and (not q(req, "category") or q(req, "category").lower() == str(v.get("category", v.get("categoryId", ""))).lower())
                 and (not q(req, "author") or q(req, "author").lower() == v2_user(data, v["channelId"]).lower())]
        return v2_feed(req, "YouTube Videos matching query: " + q(req, "q"), [v2_video(data, v) for v in found])
    if parts[0] == "videos" and len(parts) in (2, 3):
        v = next((v for v in vids if v["id"] == parts[1]), None)
        if v is None:
            return v2_not_found("Video")
        if len(parts) == 2:
            return 200, ATOM, "<?xml version='1.0' encoding='UTF-8'?>" + v2_video(data, v, True)
        if parts[2] == "comments":
            cs = sorted((c for c in data.get("comments", []) if c["videoId"] == v["id"]), key=lambda c: c["publishedAt"],
                        reverse=q(req, "sortorder") != "ascending")
            return v2_feed(req, "Comments on '%s'" % v["title"], [v2_comment(c, q(req, "v") != "2") for c in cs])
    if parts[0] == "users" and len(parts) in (2, 3):
        c = next((c for c in data.get("channels", []) if parts[1].lower() in (c.get("username", "").lower(), c["id"].lower())), None)
        if c is None:
            return v2_not_found("User")
        user = c.get("username", c["id"])
        if len(parts) == 2:
            return 200, ATOM, ("<?xml version='1.0' encoding='UTF-8'?><entry %s><id>tag:youtube.com,2008:user:%s</id><published>%s</published>"
                               "<updated>%s</updated><title>%s</title><author><name>%s</name><uri>%susers/%s</uri></author>"
                               "<yt:firstName>%s</yt:firstName><yt:lastName>%s</yt:lastName><yt:location>%s</yt:location>"
                               "<yt:statistics lastWebAccess='%s' subscriberCount='%s' videoWatchCount='%s' viewCount='%s'/>"
                               "<yt:username>%s</yt:username></entry>") % (
                NS, x(user), c.get("publishedAt", ""), c.get("publishedAt", ""), x(c.get("title", user)), x(user), GD, x(user),
                x(c.get("firstName", "")), x(c.get("lastName", "")), x(c.get("location", "")), c.get("lastWebAccess", ""),
                c.get("subscriberCount", 0), c.get("videoWatchCount", 0), c.get("viewCount", 0), x(user))
        if parts[2] == "subscriptions":
            subs = [("<entry><id>tag:youtube.com,2008:user:%s:subscription:%s</id><published>%s</published><updated>%s</updated>"
                     "<title>Activity of: %s</title><yt:username>%s</yt:username></entry>") % (
                x(user), x(s["channelId"]), s.get("publishedAt", ""), s.get("publishedAt", ""), x(s.get("title", "")),
                x(v2_user(data, s["channelId"]))) for s in c.get("subscriptions", [])]
            return v2_feed(req, "Subscriptions of " + user, subs)
    return 400, {"Content-Type": "text/plain"}, "Invalid request URI"


def handle(req):
    if req.host == "gdata.youtube.com":
        return feeds(req)
    if req.host == "www.youtube.com":
        if req.path != "/api/timedtext":
            return _engines.handle(req)
        data = load(req)
        v = next((v for v in data.get("videos", []) if v["id"] == q(req, "v")), None)
        if v is None or not v.get("captions"):
            return 404, {"Content-Type": "text/plain"}, ""
        texts = "".join('<text start="%d" dur="1">%s</text>' % (i, escape(t)) for i, t in enumerate(v["captions"]))
        return 200, {"Content-Type": "text/xml; charset=utf-8"}, '<?xml version="1.0" encoding="utf-8" ?><transcript>%s</transcript>' % texts
    if not req.path.startswith("/youtube/v3/"):
        return _engines.handle(req)
    if not q(req, "key"):
        return error(403, "keyInvalid")
    data = load(req)
    what = req.path[len("/youtube/v3/"):].rstrip("/")
    parts = q(req, "part").split(",")
    if what == "search":
        return search(req, data)
    if what == "videos":
        ids = q(req, "id").split(",")
        return page(req, [video(v, parts) for v in data.get("videos", []) if v["id"] in ids], "youtube#videoListResponse")
    if what == "channels":
        chans = [c for c in data.get("channels", []) if c["id"] in q(req, "id").split(",") or (q(req, "forUsername") and c.get("username") == q(req, "forUsername"))]
        items = [{"kind": "youtube#channel", "id": c["id"], "snippet": {"title": c.get("title", "")},
                  "statistics": {"viewCount": str(c.get("viewCount", 0)), "commentCount": str(c.get("commentCount", 0)),
                                 "subscriberCount": str(c.get("subscriberCount", 0)), "hiddenSubscriberCount": False,
                                 "videoCount": str(c.get("videoCount", 0))}} for c in chans]
        return page(req, items, "youtube#channelListResponse")
    if what == "subscriptions":
        chan = next((c for c in data.get("channels", []) if c["id"] == q(req, "channelId")), None)
        if chan is None:
            return error(404, "subscriberNotFound")
        items = [{"kind": "youtube#subscription", "id": chan["id"] + "." + s["channelId"],
                  "snippet": {"publishedAt": s.get("publishedAt", ""), "title": s.get("title", ""), "description": s.get("description", ""),
                              "resourceId": {"kind": "youtube#channel", "channelId": s["channelId"]}, "channelId": chan["id"]}}
                 for s in chan.get("subscriptions", [])]
        return page(req, items, "youtube#subscriptionListResponse")
    if what == "commentThreads":
        return comment_threads(req, data)
    return error(404, "notFound")
