"""Stand-in for the YouTube Data API v3 (www.googleapis.com/youtube/v3: search, videos, channels,
subscriptions, commentThreads) and the timed-text captions page (www.youtube.com/api/timedtext), as
there is no internet here. Answers are computed from the data store
PELNEREL_WEB_ROOT/www.googleapis.com/youtube.json that the test or the run writes:
{"videos": [{"id", "channelId", "channelTitle", "title", "description", "publishedAt", "categoryId",
  "duration", "viewCount", "likeCount", "dislikeCount", "commentCount", "topicIds": [...],
  "captions": ["line", ...]}],
 "channels": [{"id", "username", "title", "viewCount", "subscriberCount", "videoCount",
  "subscriptions": [{"channelId", "title", "description", "publishedAt"}]}],
 "comments": [{"id", "videoId", "parentId" (for a reply), "authorDisplayName", "authorChannelUrl",
  "textDisplay", "publishedAt", "likeCount"}]}
Any non-empty key is accepted. Other www.googleapis.com paths go to the search engines' stand-in.
"""
import importlib.util, json, os
from xml.sax.saxutils import escape

HOSTS = ["www.googleapis.com", "www.youtube.com"]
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


def handle(req):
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
