#!/usr/bin/env python3
"""Stand-in for the servers that JMR and JMT talk to, which can't be had here: the service page
(https://service.example/svc.aspx, and JMT's log page https://svc.logservice.example/svc.aspx) and
the setup download (https://updates.example). It listens on 127.0.0.1 and is reached as an HTTP
proxy: through ProxyServer/ProxyPort in jms.ini or Mono's http_proxy variable. It answers CONNECT
and speaks TLS for those hosts with the certificate it is given.

The page answers a POST without form fields with a form holding __VIEWSTATE and
__EVENTVALIDATION. A second POST must carry them back with boxCMD (JMRHB or ERROR),
boxSerialNr, boxPassword and boxMessage; it is logged as one JSON line and answered with the
files of the payload folder as FILE=name[length] records. While a file named "fail" lies in the
state folder, the page answers 500; while a file named "novalidation" lies there, its form has no
__EVENTVALIDATION. The download serves the setup file it is given.

  servicepage.py <state folder> <payload folder> <setup file> <server cert.pem> <server key.pem> [seconds to live]
It prints the port it listens on, and stops by itself after the given time (600 s by default).
"""
import json
import os
import secrets
import ssl
import sys
import threading
import urllib.parse
from http.server import ThreadingHTTPServer
from tunnel import TunnelHandler

state_dir, payload_dir, setup_file, server_cert, server_key = sys.argv[1:6]
lifetime = float(sys.argv[6]) if len(sys.argv) > 6 else 600
issued = set()
HOSTS = ("service.example", "svc.logservice.example", "updates.example")
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(server_cert, server_key)


class Handler(TunnelHandler):
    contexts = {host: context for host in HOSTS}

    def answer(self, status, body, content_type="text/html; charset=utf-8"):
        data = body.encode("utf-8") if isinstance(body, str) else body
        self.send_response(status)
        self.send_header("Content-Type", content_type)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_GET(self):
        if self.host == "updates.example":
            with open(setup_file, "rb") as f:
                return self.answer(200, f.read(), "application/octet-stream")
        self.answer(404, "not found")

    def do_POST(self):
        length = int(self.headers.get("Content-Length") or 0)
        form = urllib.parse.parse_qs(self.rfile.read(length).decode("utf-8"), keep_blank_values=True)
        if self.path.lower() != "/svc.aspx" or self.host not in ("service.example", "svc.logservice.example"):
            return self.answer(404, "not found")
        if os.path.exists(os.path.join(state_dir, "fail")):
            return self.answer(500, "server error")
        if "__VIEWSTATE" not in form:
            view_state, validation = secrets.token_urlsafe(24), secrets.token_urlsafe(16)
            if os.path.exists(os.path.join(state_dir, "novalidation")):
                issued.add((view_state, ""))
                return self.answer(200, '<form method="post" action="svc.aspx">'
                                   f'<input type="hidden" name="__VIEWSTATE" id="__VIEWSTATE" value="{view_state}" /></form>')
            issued.add((view_state, validation))
            return self.answer(200, '<form method="post" action="svc.aspx">'
                               f'<input type="hidden" name="__VIEWSTATE" id="__VIEWSTATE" value="{view_state}" />'
                               f'<input type="hidden" name="__EVENTVALIDATION" id="__EVENTVALIDATION" value="{validation}" />'
                               '</form>')
        fields = {k: v[0] for k, v in form.items()}
        if ((fields.get("__VIEWSTATE"), fields.get("__EVENTVALIDATION")) not in issued
                or fields.get("boxCMD") not in ("JMRHB", "ERROR")
                or not all(k in fields for k in ("boxSerialNr", "boxPassword", "boxMessage"))):
            return self.answer(400, "bad request")
        fields["host"] = self.host
        with open(os.path.join(state_dir, "posts.log"), "a", encoding="utf-8") as log:
            log.write(json.dumps(fields) + "\n")
        body = ""
        if fields["boxCMD"] == "JMRHB":
            for name in sorted(os.listdir(payload_dir)):
                with open(os.path.join(payload_dir, name), encoding="utf-8") as f:
                    content = f.read()
                body += "FILE=%s[%09d]\r\n%s\n" % (name, len(content), content)
        self.answer(200, body + "OK")


server = ThreadingHTTPServer(("127.0.0.1", 0), Handler)
print(server.server_address[1], flush=True)
threading.Timer(lifetime, server.shutdown).start()
server.serve_forever()
