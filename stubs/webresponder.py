# Stand-in for the web that ImapIdleService's network probe asks: answers 200 to any GET on 127.0.0.1.
# Usage: python3 webresponder.py PORT, then http_proxy=http://127.0.0.1:PORT for the program.
import http.server
import sys


class Responder(http.server.BaseHTTPRequestHandler):
    def do_GET(self):
        self.send_response(200)
        self.send_header("Content-Length", "2")
        self.end_headers()
        self.wfile.write(b"OK")


http.server.ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Responder).serve_forever()
