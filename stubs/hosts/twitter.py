"""Stand-in for the Twitter API (there is no internet here), api.twitter.com:
- sign-in (a plain stand-in that accepts whatever the user enters): POST /oauth/request_token,
  GET /oauth/authenticate (a page showing a PIN), POST /oauth/access_token (any PIN), POST
  /oauth2/token (Basic credentials -> an app-only bearer token); a request without an OAuth or Bearer
  Authorization header is answered 401;
- POST /1/statuses/update.json (status=...) answers the new tweet;
- GET /1.1/search/tweets.json: q (words that must all be in the text, from:NAME for a user; empty for
  all), lang, count, since_id, max_id -> {"statuses":[...],"search_metadata":{...}}, newest first;
- GET /1.1/statuses/user_timeline.json: screen_name, count, since_id, max_id -> [tweets], newest first;
- GET /2/tweets/<id> -> {"data":{"id","text",...}} or a 404 error.
Tweets are computed from the data store DIR/api.twitter.com/tweets.json: a list of objects with "id"
(a number), "created_at", "text", "lang", "screen_name", "name" and optionally "source" and
"coordinates". Each tweet is written as the API lays it out, starting with its "metadata".
"""
import json, os, random, urllib.parse

HOSTS = ["api.twitter.com"]
JS = {"Content-Type": "application/json; charset=utf-8", "X-Rate-Limit-Remaining": "179", "X-Rate-Limit-Reset": "900"}
FORM = {"Content-Type": "text/html; charset=utf-8"}


def dump(o):
    return json.dumps(o, separators=(",", ":"), ensure_ascii=False)


def tweet(t):
    return {"metadata": {"iso_language_code": t.get("lang", "en"), "result_type": "recent"},
            "created_at": t["created_at"], "id": t["id"], "id_str": str(t["id"]), "text": t["text"],
            "source": t.get("source", "web"), "user": {"id": 1, "id_str": "1", "name": t["name"], "screen_name": t["screen_name"], "location": "", "description": ""},
            "geo": None, "coordinates": t.get("coordinates"), "lang": t.get("lang", "en")}


def page(tweets, q):
    since, maxid = int(q.get("since_id", "0")), int(q.get("max_id", "0") or 0)
    tweets = sorted([t for t in tweets if t["id"] > since and (maxid == 0 or t["id"] <= maxid)], key=lambda t: -t["id"])
    return [tweet(t) for t in tweets[:int(q.get("count", "15"))]]


def handle(req):
    q = {k: v[0] for k, v in req.query.items()}
    if req.path == "/oauth/authenticate":
        return 200, FORM, "<html><body><p>Twitter sign-in stand-in. Your PIN: <code>%07d</code></p></body></html>" % random.randint(0, 9999999)
    auth = req.headers.get("Authorization", req.headers.get("authorization", ""))
    if req.path == "/oauth2/token" and auth.startswith("Basic "):
        return 200, JS, dump({"token_type": "bearer", "access_token": "AAAA%d" % random.randint(1, 10 ** 9)})
    if not auth.startswith(("OAuth", "Bearer ")):
        return 401, JS, dump({"errors": [{"code": 215, "message": "Bad Authentication data."}]})
    if req.path in ("/1/statuses/update.json", "/1.1/statuses/update.json") and req.method == "POST":
        text = urllib.parse.parse_qs(req.body.decode("utf-8")).get("status", [""])[0]
        return 200, JS, dump(tweet({"id": random.randint(10 ** 6, 10 ** 9), "created_at": "", "text": text, "screen_name": "standin", "name": "Stand-in"}))
    if req.path == "/oauth/request_token":
        return 200, FORM, "oauth_token=req%d&oauth_token_secret=reqsecret&oauth_callback_confirmed=true" % random.randint(1, 10 ** 9)
    if req.path == "/oauth/access_token":
        return 200, FORM, "oauth_token=1-access&oauth_token_secret=accesssecret&user_id=1&screen_name=standin"
    path = os.path.join(req.store, "tweets.json")
    tweets = json.load(open(path, encoding="utf-8")) if os.path.isfile(path) else []
    if req.path == "/1.1/search/tweets.json":
        words = q.get("q", "").lower().split()
        users = [w[5:] for w in words if w.startswith("from:")]
        words = [w for w in words if not w.startswith("from:")]
        found = [t for t in tweets if all(w in t["text"].lower() for w in words) and all(u == t["screen_name"].lower() for u in users)
                 and ("lang" not in q or t.get("lang", "en") == q["lang"])]
        statuses = page(found, q)
        return 200, JS, dump({"statuses": statuses, "search_metadata": {"count": len(statuses), "query": q.get("q", "")}})
    if req.path == "/1.1/statuses/user_timeline.json":
        name = q.get("screen_name", "").lower()
        return 200, JS, dump(page([t for t in tweets if t["screen_name"].lower() == name], q))
    if req.path.startswith("/2/tweets/"):
        for t in tweets:
            if str(t["id"]) == req.path[10:]:
                return 200, JS, dump({"data": {"id": str(t["id"]), "text": t["text"], "edit_history_tweet_ids": [str(t["id"])]}})
        return 200, JS, dump({"errors": [{"value": req.path[10:], "detail": "Could not find tweet with id: [%s]." % req.path[10:], "title": "Not Found Error"}]})
    return 404, JS, dump({"errors": [{"code": 34, "message": "Sorry, that page does not exist."}]})
