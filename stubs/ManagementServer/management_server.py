#!/usr/bin/env python3
# Stand-in for the management server (it commands other machines): a small local HTTP server.
#   POST /InformInventory?computer=..&function=..  keeps the body (inventory lines) as a file in the
#                                                  inventories folder
#   GET  /FindAllTask?uniqueId=..&function=..      answers the lines of the releases file:
#        releaseType<TAB>releaseId<TAB>idString<TAB>md5<TAB>options
# Usage: python3 management_server.py [--port 8089] [--dir FOLDER]   (FOLDER, default the current one, holds
#        releases.txt and gets inventories/; releases.txt here is an example)
import argparse, datetime, os, re
from http.server import BaseHTTPRequestHandler, HTTPServer
from urllib.parse import urlparse, parse_qs

ap = argparse.ArgumentParser()
ap.add_argument("--port", type=int, default=8089)
ap.add_argument("--dir", default=".")
opt = ap.parse_args()


class Handler(BaseHTTPRequestHandler):
    def answer(self, code, text=""):
        data = text.encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", "text/plain; charset=utf-8")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_POST(self):
        url = urlparse(self.path)
        if url.path != "/InformInventory":
            return self.answer(404)
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        computer = re.sub(r"[^\w.-]", "_", parse_qs(url.query).get("computer", ["unknown"])[0])
        folder = os.path.join(opt.dir, "inventories")
        os.makedirs(folder, exist_ok=True)
        name = "%s_%s.txt" % (computer, datetime.datetime.now().strftime("%Y%m%d%H%M%S%f"))
        with open(os.path.join(folder, name), "wb") as f:
            f.write(body)
        self.answer(200)

    def do_GET(self):
        if urlparse(self.path).path != "/FindAllTask":
            return self.answer(404)
        path = os.path.join(opt.dir, "releases.txt")
        text = open(path, encoding="utf-8").read() if os.path.exists(path) else ""
        self.answer(200, text)


print("management server stand-in on 127.0.0.1:%d, folder %s" % (opt.port, opt.dir), flush=True)
HTTPServer(("127.0.0.1", opt.port), Handler).serve_forever()
