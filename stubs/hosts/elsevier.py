"""Stand-in for the Scopus Search API (api.elsevier.com) that the Scopus download and whole-issue jobs
call (there is no internet here): GET https://api.elsevier.com/content/search/scopus?query=...&apikey=...
&count=N and either &cursor=* (then the @next of the last answer) or &start=K, with optional &date=Y or
Y1-Y2 and &sort. It answers the search-results JSON: opensearch:totalResults, cursor @current/@next and
one entry per record, the records' authors and affiliations as the author and affiliation lists.

Computed from the data store DIR/api.elsevier.com/scopus.tsv: a header line naming the columns, then one
record a line. Columns named as the entry's fields (dc:identifier, dc:title, prism:publicationName,
prism:volume, prism:issueIdentifier, prism:coverDate, prism:doi, citedby-count, ...) are sent as they
are; "authors" holds "authid,surname,given-name,afid" items separated by "|", "affiliations"
"afid,affilname,country" items separated by "|"; any other column (such as subjarea or doctype) is only
searched. A query is FIELD(value) clauses and bare words joined by AND (OR and AND NOT are read too);
a clause matches when its value's words occur in the field's columns: TITLE-ABS-KEY and bare words in
the title, description and keywords, SRCTITLE the publication name, AUTHLASTNAME the authors' surnames,
YEAR/PUBYEAR the cover date's year, VOLUME, ISSUE, DOI their fields, any other the column of that name.
Any non-empty API key is accepted; none gives 401. A store file fail.txt of HTTP status codes, one a line,
makes each request answer the first code left there, which it then takes off.
"""
import json, os, re

HOSTS = ["api.elsevier.com"]

FIELDS = {"title-abs-key": ["dc:title", "dc:description", "authkeywords"], "title": ["dc:title"],
          "abs": ["dc:description"], "key": ["authkeywords"], "srctitle": ["prism:publicationName"],
          "exactsrctitle": ["prism:publicationName"], "volume": ["prism:volume"],
          "issue": ["prism:issueIdentifier"], "doi": ["prism:doi"], "issn": ["prism:issn"]}


def words(text):
    return re.findall(r"[a-z0-9]+", text.lower())


def clause_match(field, value, rec):
    want = words(value)
    if field in ("year", "pubyear"):
        return rec.get("prism:coverDate", "")[:4] in want
    if field == "authlastname":
        have = [a.split(",")[1] if len(a.split(",")) > 1 else "" for a in rec.get("authors", "").split("|")]
    else:
        have = [rec.get(c, "") for c in FIELDS.get(field, [field])]
    text = " " + " ".join(words(" ".join(have))) + " "
    return all(" %s " % w in text for w in want)


def matches(query, rec):
    """Evaluates the query left to right: clauses and words joined by AND, OR or AND NOT."""
    tokens = re.findall(r'([A-Za-z][A-Za-z-]*)\(((?:[^()]|\([^()]*\))*)\)|"([^"]*)"|(\S+)', query)
    result, op = None, "AND"
    for field, value, phrase, word in tokens:
        if not field and word.upper() in ("AND", "OR", "NOT"):
            op = "AND NOT" if word.upper() == "NOT" else word.upper()
            continue
        hit = clause_match(field.lower(), value, rec) if field else clause_match("title-abs-key", phrase or word, rec)
        if result is None:
            result = hit
        elif op == "OR":
            result = result or hit
        elif op == "AND NOT":
            result = result and not hit
        else:
            result = result and hit
        op = "AND"
    return bool(result)


def entry(rec):
    e = {"@_fa": "true", "dc:identifier": rec.get("dc:identifier", "")}
    for k, v in rec.items():
        if ":" in k or k in ("citedby-count", "authkeywords", "subtypeDescription", "openaccess"):
            if k not in ("prism:aggregationType", "subtypeDescription", "authkeywords", "openaccess"):
                e[k] = v
    affs = [a.split(",") for a in rec.get("affiliations", "").split("|") if a]
    e["affiliation"] = [{"@_fa": "true", "affiliation-url": "https://api.elsevier.com/content/affiliation/affiliation_id/" + a[0],
                         "afid": a[0], "affilname": a[1] if len(a) > 1 else "",
                         "affiliation-country": a[2] if len(a) > 2 else ""} for a in affs]
    for k in ("prism:aggregationType", "subtypeDescription"):
        if k in rec:
            e[k] = rec[k]
    auths = [a.split(",") for a in rec.get("authors", "").split("|") if a]
    e["author"] = [{"@_fa": "true", "author-url": "https://api.elsevier.com/content/author/author_id/" + a[0],
                    "authid": a[0], "authname": "%s %s." % (a[1], a[2][:1]) if len(a) > 2 else a[0],
                    "surname": a[1] if len(a) > 1 else "", "given-name": a[2] if len(a) > 2 else "",
                    "afid": [{"@_fa": "true", "$": a[3]}] if len(a) > 3 else []} for a in auths]
    for k in ("authkeywords", "openaccess"):
        if k in rec:
            e[k] = rec[k]
    return e


def handle(req):
    q = {k: v[0] for k, v in req.query.items()}
    if req.path.rstrip("/") != "/content/search/scopus":
        return 404, {"Content-Type": "application/json"}, '{"service-error":{"status":{"statusCode":"RESOURCE_NOT_FOUND"}}}'
    if not (q.get("apikey") or req.headers.get("X-ELS-APIKey")):
        return 401, {"Content-Type": "application/json"}, '{"error-response":{"error-code":"AUTHENTICATION_ERROR"}}'
    code = req.fail_code()
    if code:
        return code, {"Content-Type": "application/json"}, '{"service-error":{"status":{"statusCode":"GENERAL_SYSTEM_ERROR"}}}'
    path = os.path.join(req.store, "scopus.tsv")
    lines = open(path, encoding="utf-8").read().splitlines() if os.path.isfile(path) else []
    head = lines[0].split("\t") if lines else []
    recs = [dict(zip(head, l.split("\t"))) for l in lines[1:] if l.strip()]
    hits = [r for r in recs if matches(q.get("query", ""), r)]
    if q.get("date"):
        y = q["date"].split("-")
        hits = [r for r in hits if y[0] <= r.get("prism:coverDate", "")[:4] <= y[-1]]
    sort = q.get("sort", "")
    if sort:
        key = {"coverdate": "prism:coverDate", "publicationname": "prism:publicationName"}.get(sort.lstrip("+- ").lower(), sort.lstrip("+- "))
        hits.sort(key=lambda r: r.get(key, ""), reverse=sort.startswith("-"))
    count = int(q.get("count", "25") or 25)
    cursor = q.get("cursor")
    start = int(cursor[1:]) if cursor and cursor.startswith("c") and cursor[1:].isdigit() else int(q.get("start", "0") or 0)
    page = hits[start:start + count]
    res = {"opensearch:totalResults": str(len(hits)), "opensearch:startIndex": str(start),
           "opensearch:itemsPerPage": str(len(page)), "opensearch:Query": {"@searchTerms": q.get("query", "")}}
    if cursor is not None:
        res["cursor"] = {"@current": cursor, "@next": "c%d" % (start + len(page))}
    res["entry"] = [entry(r) for r in page] if page else [{"@_fa": "true", "error": "Result set was empty"}]
    return 200, {"Content-Type": "application/json"}, json.dumps({"search-results": res}, separators=(",", ":"))
