"""Stand-in for the genderize.io first-name API that the Genderize first names job calls (there is no
internet here): GET https://api.genderize.io/?name=<name>[&country_id=<cc>] answers
{"name":..,"gender":..,"probability":..,"count":..[,"country_id":..]}, gender null, probability 0 and
count 0 for a name it doesn't hold. Computed from the data store DIR/api.genderize.io/names.tsv (lines
"name<TAB>gender<TAB>probability<TAB>count[<TAB>country]"); a row with a country answers only for that
country, one without answers for any. Names and countries are compared case-insensitively.
"""
import json, os

HOSTS = ["api.genderize.io"]


def handle(req):
    name = (req.query.get("name") or [""])[0]
    country = (req.query.get("country_id") or [""])[0]
    path = os.path.join(req.store, "names.tsv")
    rows = open(path, encoding="utf-8").read().splitlines() if os.path.isfile(path) else []
    answer = {"name": name, "gender": None, "probability": 0, "count": 0}
    for row in rows:
        f = (row.split("\t") + ["", "", "", ""])[:5]
        if f[0].strip().lower() == name.lower() and f[4].strip().lower() in ("", country.lower()):
            answer = {"name": name, "gender": f[1].strip(), "probability": float(f[2]), "count": int(f[3])}
            break
    if country:
        answer["country_id"] = country.upper()
    return 200, {"Content-Type": "application/json"}, json.dumps(answer, separators=(",", ":"))
