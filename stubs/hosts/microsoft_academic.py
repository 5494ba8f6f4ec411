"""Stand-in for the Microsoft Academic Knowledge API's evaluate method
(api.labs.cognitive.microsoft.com/academic/v1.0/evaluate), which is gone and can't be reached here.

GET ?expr=<query expression>&attributes=<list>&count=N[&offset=K] with the Ocp-Apim-Subscription-Key
header (any non-empty key). The papers are the data store's papers.json: a list of entities in the API's
attribute names, e.g. {"Id": 1, "Ti": "web links", "Y": 2015, "CC": 3, "AA": [{"AuN": "j smith", "AuId": 7,
"AfN": "x university", "AfId": 8}], "F": [{"FN": "webometrics", "FId": 9}], "J": {"JN": "scientometrics",
"JId": 10} or "C": {"CN": ..., "CId": ...}, "E": {"DN": "Web Links", "VFN": "Scientometrics", "DOI": "...",
"ANF": [{"FN": "John", "LN": "Smith"}]}}.
The expression is evaluated: And(...), Or(...), Composite(X.Y='v'), Attr='v' (string values compared in
lower case), Attr=N, Attr>N, Attr<N, Attr>=N, Attr<=N. Matches are ranked by citations (CC), each with a
logprob computed from its rank; only the requested attributes are returned, E as an escaped JSON string.
"""
import json, math, os, re

HOSTS = ["api.labs.cognitive.microsoft.com"]

TOKEN = re.compile(r"\s*(And|Or|Composite|\(|\)|,|'[^']*'|[A-Za-z][\w.]*|>=|<=|=|>|<|-?\d+(?:\.\d+)?)")


def _tokens(expr):
    out, pos = [], 0
    while pos < len(expr.rstrip()):
        m = TOKEN.match(expr, pos)
        if not m:
            raise ValueError("bad expression at %d" % pos)
        out.append(m.group(1))
        pos = m.end()
    return out


def _parse(tokens, i=0):
    """(predicate, next index) for the expression starting at tokens[i]."""
    t = tokens[i]
    if t in ("And", "Or", "Composite"):
        if tokens[i + 1] != "(":
            raise ValueError("( expected")
        parts, i = [], i + 2
        while True:
            pred, i = _parse(tokens, i)
            parts.append(pred)
            if tokens[i] == ",":
                i += 1
            elif tokens[i] == ")":
                i += 1
                break
            else:
                raise ValueError(", or ) expected")
        if t == "Or":
            return (lambda e: any(p(e) for p in parts)), i
        return (lambda e: all(p(e) for p in parts)), i
    attr, op, value = t, tokens[i + 1], tokens[i + 2]
    if op not in ("=", ">", "<", ">=", "<="):
        raise ValueError("operator expected")
    return _compare(attr, op, value), i + 3


def _values(entity, attr):
    """Every value of a dotted attribute: Y, J.JN, AA.AuN (one per author)."""
    vals = [entity]
    for part in attr.split("."):
        nxt = []
        for v in vals:
            v = v.get(part) if isinstance(v, dict) else None
            nxt.extend(v if isinstance(v, list) else [] if v is None else [v])
        vals = nxt
    return vals


def _compare(attr, op, value):
    if value.startswith("'"):
        want = value.strip("'").lower()
        return lambda e: op == "=" and any(str(v).lower() == want for v in _values(e, attr))
    num = float(value)
    ops = {"=": lambda a: a == num, ">": lambda a: a > num, "<": lambda a: a < num, ">=": lambda a: a >= num, "<=": lambda a: a <= num}
    return lambda e: any(isinstance(v, (int, float)) and ops[op](v) for v in _values(e, attr))


def _select(entity, attributes):
    """The entity cut to the requested attributes (E as an escaped JSON string)."""
    out = {}
    for name in attributes:
        top, _, sub = name.partition(".")
        if top not in entity:
            continue
        value = entity[top]
        if top == "E":
            out["E"] = json.dumps(value, separators=(",", ":"))
        elif not sub:
            out[top] = value
        elif isinstance(value, list):
            have = out.setdefault(top, [{} for _ in value])
            for d, v in zip(have, value):
                if sub in v:
                    d[sub] = v[sub]
        elif isinstance(value, dict) and sub in value:
            out.setdefault(top, {})[sub] = value[sub]
    return out


def _json(status, obj):
    return status, {"Content-Type": "application/json; charset=utf-8"}, json.dumps(obj, separators=(",", ":"))


def handle(req):
    if req.path.rstrip("/").lower() != "/academic/v1.0/evaluate":
        return _json(404, {"error": {"code": "NotFound", "message": "Resource not found"}})
    key = {k.lower(): v for k, v in req.headers.items()}.get("ocp-apim-subscription-key", "")
    if not key.strip():
        return _json(401, {"error": {"code": "Unspecified", "message": "Access denied due to invalid subscription key."}})
    expr = req.query.get("expr", [""])[0]
    try:
        pred, end = _parse(_tokens(expr))
        if end != len(_tokens(expr)):
            raise ValueError("text after the expression")
        count = int(req.query.get("count", ["10"])[0])
        offset = int(req.query.get("offset", ["0"])[0])
    except (ValueError, IndexError) as ex:
        return _json(400, {"error": {"code": "BadArgument", "message": "Invalid query expression: %s" % ex}})
    store = os.path.join(req.store, "papers.json")
    papers = json.load(open(store, encoding="utf-8")) if os.path.isfile(store) else []
    found = sorted((p for p in papers if pred(p)), key=lambda p: (-p.get("CC", 0), p.get("Id", 0)))
    attributes = [a for a in req.query.get("attributes", ["Id"])[0].split(",") if a]
    entities = []
    for rank, paper in enumerate(found[offset:offset + count], offset):
        logprob = round(-15.0 - math.log(1 + rank) + math.log(1 + paper.get("CC", 0)) / 10, 3)
        entity = {"logprob": logprob, "prob": round(math.exp(logprob), 12)}
        entity.update(_select(paper, attributes))
        entities.append(entity)
    return _json(200, {"expr": expr, "entities": entities})
