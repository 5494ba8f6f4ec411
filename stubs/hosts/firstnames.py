"""Stand-in for the first-name lists that the gender job fetches when they are not on disk (there is no
internet here): http://firstnames.example/MaleNames.txt and /FemaleNames.txt, plain text, one first name
a line.

The lists are computed from the data store DIR/firstnames.example/names.tsv: lines "name<TAB>gender",
gender M or F (case-insensitive; other lines are skipped). Each list holds the names of its gender, in
the order of the store, each once. Any other path is answered 404.
"""
import os

HOSTS = ["firstnames.example"]
LISTS = {"/malenames.txt": "M", "/femalenames.txt": "F"}


def handle(req):
    gender = LISTS.get(req.path.lower())
    store = os.path.join(req.store, "names.tsv")
    if gender is None or not os.path.isfile(store):
        return 404, {"Content-Type": "text/plain; charset=utf-8"}, "Not Found: %s" % req.path
    names = []
    with open(store, encoding="utf-8") as f:
        for line in f:
            parts = line.rstrip("\r\n").split("\t")
            if len(parts) >= 2 and parts[1].strip().upper() == gender and parts[0].strip() not in names:
                names.append(parts[0].strip())
    return 200, {"Content-Type": "text/plain; charset=utf-8"}, "".join(n + "\r\n" for n in names)
