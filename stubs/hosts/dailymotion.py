"""Stand-in for the DailyMotion data API (there is no internet here): api.dailymotion.com
/channel/<name>/videos and /group/<name>/videos (limit, page from 1) and /video/<id>?fields=a,b,...

Answers are computed from the data store DIR/api.dailymotion.com/videos.json: a list of videos, each an
object with "id", "channel" (a name), "groups" (a list of names) and any other fields (title,
views_total, ...). A listing holds the videos of that channel or group, in the store's order, paged by
limit, as compact JSON {"page","limit","has_more","list":[{"id","title"}]}; a video answers the fields
asked for that it has. An unknown video or path is answered 404 with a JSON error.
"""
import json, os

HOSTS = ["api.dailymotion.com"]
JS = {"Content-Type": "application/json; charset=utf-8"}


def dump(o):
    return json.dumps(o, separators=(",", ":"), ensure_ascii=False)


def handle(req):
    path = os.path.join(req.store, "videos.json")
    videos = json.load(open(path, encoding="utf-8")) if os.path.isfile(path) else []
    parts = [p for p in req.path.split("/") if p]
    if len(parts) == 3 and parts[0] in ("channel", "group") and parts[2] == "videos":
        if parts[0] == "channel":
            found = [v for v in videos if v.get("channel") == parts[1]]
        else:
            found = [v for v in videos if parts[1] in v.get("groups", [])]
        limit = int(req.query.get("limit", ["10"])[0])
        page = int(req.query.get("page", ["1"])[0])
        chunk = found[(page - 1) * limit:page * limit]
        body = {"page": page, "limit": limit, "explicit": False, "total": len(found),
                "has_more": page * limit < len(found),
                "list": [{"id": v["id"], "title": v.get("title", "")} for v in chunk]}
        return 200, JS, dump(body)
    if len(parts) == 2 and parts[0] == "video":
        for v in videos:
            if v["id"] == parts[1]:
                fields = req.query.get("fields", ["id,title"])[0].split(",")
                return 200, JS, dump({f: v[f] for f in fields if f in v})
    return 404, JS, dump({"error": {"code": 404, "message": "Not found: " + req.path}})
