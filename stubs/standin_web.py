#!/usr/bin/env python3
"""Stand-in web: replaces the outside web (every http and https host) for runs and tests, as there is no
internet here.

A local proxy on 127.0.0.1 that the program reaches through http_proxy/https_proxy:
    python3 stubs/standin_web.py --root DIR --port-file F --ca-dir D
It writes its free port to F. Plain proxy requests (GET http://host/path ...) are answered directly;
CONNECT host:443 is answered with TLS, using a certificate for that host signed by a CA that it creates
in D (D/ca.crt, D/ca.key) when absent; Mono trusts it after `cert-sync --user D/ca.crt`. Each CA's
name ends in a random tag: Mono's store files CAs by the hash of their name, so CAs of runs side by side
must not share one.

Each request goes to the handler of its host: stubs/hosts/<name>.py holds HOSTS = ["host", ...] and
def handle(req) returning (status, headers_dict, body). req has method, url, scheme, host, path, query
(urllib.parse.parse_qs), headers (dict), body (bytes) and store (the folder DIR/<host>/); req.fail_code()
takes the first HTTP status code off the store's fail.txt (codes one a line) and gives it, None if none.

A host with no handler gets the pages handler, which serves the files of DIR/<host>/:
- DIR/<host>/<path>?<query> (a file named with the request's query) is sent when it exists, else
  DIR/<host>/<path>, with a Content-Type from its extension (html as text/html; charset=utf-8,
  other types by mimetypes, so binary files such as .pdf or .zip arrive as they are);
- a path naming a folder (or ending in /) sends its index.html (or index.htm);
- a path with no file is answered 404 Not Found;
- redirects: lines "path<TAB>target[<TAB>status]" in DIR/<host>/_redirects.txt; a request whose path
  (with its query, or else without it) equals path is answered with status (default 301) and
  Location: target (a full URL or a path on the same host).
HEAD is answered as GET without the body.
"""
import argparse, glob, http.server, importlib.util, mimetypes, os, ssl, subprocess, sys, threading
import tempfile, traceback, urllib.parse


class Req:
    def fail_code(self):
        fail = os.path.join(self.store, "fail.txt")
        codes = open(fail).read().split() if os.path.isfile(fail) else []
        if codes:
            open(fail, "w").write("\n".join(codes[1:]))
            return int(codes[0])


def pages(req):
    folder = req.store
    qs = urllib.parse.urlsplit(req.url).query
    redirects = os.path.join(folder, "_redirects.txt")
    if os.path.isfile(redirects):
        wanted = [req.path + "?" + qs] if qs else []
        wanted.append(req.path)
        table = {}
        with open(redirects, encoding="utf-8") as f:
            for line in f:
                parts = line.rstrip("\r\n").split("\t")
                if len(parts) >= 2 and parts[0] not in table:
                    table[parts[0]] = parts[1:]
        for w in wanted:
            if w in table:
                target = table[w]
                status = int(target[1]) if len(target) > 1 and target[1].strip() else 301
                body = '<html><body><a href="%s">Moved</a></body></html>' % target[0]
                return status, {"Location": target[0], "Content-Type": "text/html; charset=utf-8"}, body
    rel = urllib.parse.unquote(req.path).lstrip("/")
    full = os.path.normpath(os.path.join(folder, rel))
    if qs and os.path.isfile(full + "?" + qs):
        full += "?" + qs
    if not (full + os.sep).startswith(os.path.normpath(folder) + os.sep) and full != os.path.normpath(folder):
        full = ""
    if full and os.path.isdir(full):
        for name in ("index.html", "index.htm"):
            if os.path.isfile(os.path.join(full, name)):
                full = os.path.join(full, name)
                break
    ext = os.path.splitext(full.split("?")[0])[1].lower()
    if not full or not os.path.isfile(full) or os.path.basename(full) == "_redirects.txt":
        return 404, {"Content-Type": "text/html; charset=utf-8"}, \
            "<html><head><title>404 Not Found</title></head><body>Not Found: %s</body></html>" % req.path
    if ext in (".html", ".htm", ""):
        ctype = "text/html; charset=utf-8"
    else:
        ctype = mimetypes.guess_type("file" + ext)[0] or "application/octet-stream"
        if ctype.startswith("text/") or ctype in ("application/json", "application/xml"):
            ctype += "; charset=utf-8"
    with open(full, "rb") as f:
        return 200, {"Content-Type": ctype}, f.read()


class Web:
    def __init__(self, root, ca_dir):
        self.root, self.ca_dir = root, ca_dir
        self.handlers = {}
        self.lock = threading.Lock()
        self.contexts = {}
        for path in sorted(glob.glob(os.path.join(os.path.dirname(os.path.abspath(__file__)), "hosts", "*.py"))):
            spec = importlib.util.spec_from_file_location("standin_host_" + os.path.basename(path)[:-3], path)
            mod = importlib.util.module_from_spec(spec)
            spec.loader.exec_module(mod)
            for h in getattr(mod, "HOSTS", []):
                self.handlers[h.lower()] = mod.handle
        self.make_ca()

    def openssl(self, *args):
        subprocess.run(["openssl"] + list(args), check=True, stdout=subprocess.DEVNULL, stderr=subprocess.DEVNULL)

    def make_ca(self):
        os.makedirs(os.path.join(self.ca_dir, "hosts"), exist_ok=True)
        self.ca_crt, self.ca_key = os.path.join(self.ca_dir, "ca.crt"), os.path.join(self.ca_dir, "ca.key")
        if not (os.path.isfile(self.ca_crt) and os.path.isfile(self.ca_key)):
            self.openssl("req", "-x509", "-newkey", "rsa:2048", "-nodes", "-keyout", self.ca_key, "-out",
                         self.ca_crt, "-days", "3650", "-subj", "/CN=PelneRel stand-in web CA " + os.urandom(4).hex(),
                         "-addext", "basicConstraints=critical,CA:TRUE",
                         "-addext", "keyUsage=critical,keyCertSign,cRLSign")
        self.leaf_key = os.path.join(self.ca_dir, "hosts", "leaf.key")
        if not os.path.isfile(self.leaf_key):
            self.openssl("genrsa", "-out", self.leaf_key, "2048")

    def context(self, host):
        with self.lock:
            if host in self.contexts:
                return self.contexts[host]
            crt = os.path.join(self.ca_dir, "hosts", host + ".crt")
            if not os.path.isfile(crt):
                with tempfile.TemporaryDirectory() as tmp:
                    csr, ext = os.path.join(tmp, "h.csr"), os.path.join(tmp, "h.ext")
                    with open(ext, "w") as f:
                        f.write("subjectAltName=DNS:%s\nextendedKeyUsage=serverAuth\n" % host)
                    self.openssl("req", "-new", "-key", self.leaf_key, "-out", csr, "-subj", "/CN=" + host)
                    self.openssl("x509", "-req", "-in", csr, "-CA", self.ca_crt, "-CAkey", self.ca_key,
                                 "-CAcreateserial", "-out", crt, "-days", "825", "-sha256", "-extfile", ext)
            ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
            ctx.load_cert_chain(crt, self.leaf_key)
            self.contexts[host] = ctx
            return ctx

    def answer(self, req):
        req.store = os.path.join(self.root, req.host)
        handler = self.handlers.get(req.host, pages)
        try:
            return handler(req)
        except Exception:
            return 500, {"Content-Type": "text/plain; charset=utf-8"}, traceback.format_exc()


class Handler(http.server.BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"
    tls_host = None

    def log_message(self, fmt, *args):
        if os.environ.get("STANDIN_WEB_LOG"):
            sys.stderr.write("standin_web: %s\n" % (fmt % args))

    def do_CONNECT(self):
        host = self.path.rsplit(":", 1)[0].lower()
        self.send_response(200, "Connection established")
        self.end_headers()
        self.wfile.flush()
        try:
            conn = self.server.web.context(host).wrap_socket(self.connection, server_side=True)
        except (ssl.SSLError, OSError):
            self.close_connection = True
            return
        self.connection = conn
        self.rfile = conn.makefile("rb", self.rbufsize)
        self.wfile = conn.makefile("wb", 0)
        self.tls_host = host
        self.close_connection = False

    def any_method(self):
        req = Req()
        req.method = self.command
        if self.tls_host:
            req.scheme, req.host, target = "https", self.tls_host, self.path
            req.url = "https://" + self.tls_host + self.path
        elif "://" in self.path:
            req.url = self.path
            parts = urllib.parse.urlsplit(self.path)
            req.scheme, req.host = parts.scheme, parts.hostname or ""
        else:
            req.scheme, req.host = "http", (self.headers.get("Host") or "").split(":")[0]
            req.url = "http://" + req.host + self.path
        req.host = req.host.lower()
        parts = urllib.parse.urlsplit(req.url)
        req.path = parts.path or "/"
        req.query = urllib.parse.parse_qs(parts.query, keep_blank_values=True)
        req.headers = dict(self.headers.items())
        length = int(self.headers.get("Content-Length") or 0)
        req.body = self.rfile.read(length) if length else b""
        status, headers, body = self.server.web.answer(req)
        if isinstance(body, str):
            body = body.encode("utf-8")
        self.send_response(status)
        for k, v in (headers or {}).items():
            if k.lower() != "content-length":
                self.send_header(k, v)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        if self.command != "HEAD":
            self.wfile.write(body)
        self.wfile.flush()

    do_GET = do_POST = do_HEAD = do_PUT = do_DELETE = do_PATCH = do_OPTIONS = any_method


def main():
    ap = argparse.ArgumentParser()
    ap.add_argument("--root", required=True)
    ap.add_argument("--port-file", required=True)
    ap.add_argument("--ca-dir", required=True)
    a = ap.parse_args()
    os.makedirs(a.root, exist_ok=True)
    server = http.server.ThreadingHTTPServer(("127.0.0.1", 0), Handler)
    server.daemon_threads = True
    server.web = Web(os.path.abspath(a.root), os.path.abspath(a.ca_dir))
    tmp = a.port_file + ".tmp"
    with open(tmp, "w") as f:
        f.write(str(server.server_address[1]))
    os.replace(tmp, a.port_file)
    server.serve_forever()


if __name__ == "__main__":
    main()
