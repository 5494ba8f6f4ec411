"""Stand-in for Tumblr's tagged-posts API (there is no internet here): api.tumblr.com/v2/tagged?tag=T
[&before=TIMESTAMP][&limit=N, default 20]&api_key=K, compact JSON {"meta":{...},"response":[posts]}.

Answers are computed from the data store DIR/api.tumblr.com/posts.json: a list of posts, each an object
starting with "blog_name" and holding id, post_url, type, date, timestamp, format, tags (a list),
note_count and its type's fields (title/body, caption, text/source, ...). The answer holds the posts
carrying the tag (case-insensitive) older than before, newest first, at most limit. A missing api_key
answers 401; another path 404.
"""
import json, os

HOSTS = ["api.tumblr.com"]
JS = {"Content-Type": "application/json; charset=utf-8"}


def dump(o):
    return json.dumps(o, separators=(",", ":"))


def handle(req):
    q = {k: v[0] for k, v in req.query.items()}
    if req.path != "/v2/tagged":
        return 404, JS, dump({"meta": {"status": 404, "msg": "Not Found"}, "response": []})
    if not q.get("api_key"):
        return 401, JS, dump({"meta": {"status": 401, "msg": "Not Authorized"}, "response": []})
    path = os.path.join(req.store, "posts.json")
    posts = json.load(open(path, encoding="utf-8")) if os.path.isfile(path) else []
    tag = q.get("tag", "").lower()
    before = int(q.get("before", "0") or 0)
    found = [p for p in posts if tag in [t.lower() for t in p.get("tags", [])] and (before == 0 or p["timestamp"] < before)]
    found.sort(key=lambda p: -p["timestamp"])
    found = [dict(p, featured_in_tag=p.get("featured_in_tag", []), highlighted=p.get("highlighted", [])) for p in found[:int(q.get("limit", "20"))]]
    return 200, JS, dump({"meta": {"status": 200, "msg": "OK"}, "response": found})
