#!/usr/bin/env python3
"""Stand-in for the EU VIES checkVatService, which can't be had here. It listens on 127.0.0.1 and
is reached as an HTTP proxy through Mono's http_proxy variable, since the caller names the
service's own address. It answers the SOAP checkVat operation from a table of registered
numbers, a JSON file it is given: {"BE0123456789": {"name": "...", "address": "..."}}. A number
that is not in the table is answered valid false.

  vies.py <table.json> [seconds to live]
It prints the port it listens on, and stops by itself after the given time (600 s by default).
"""
import datetime
import json
import sys
import threading
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

TYPES = "urn:ec.europa.eu:taxud:vies:services:checkVat:types"
with open(sys.argv[1], encoding="utf-8") as f:
    registered = json.load(f)
lifetime = float(sys.argv[2]) if len(sys.argv) > 2 else 600


class Handler(BaseHTTPRequestHandler):
    def answer(self, status, body):
        data = body.encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", "text/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        if not self.path.endswith("/taxation_customs/vies/services/checkVatService"):
            return self.answer(404, "")
        request = ET.fromstring(body).find(".//{%s}checkVat" % TYPES)
        if request is None:
            return self.answer(500, fault("INVALID_INPUT"))
        country = request.findtext("{%s}countryCode" % TYPES, "")
        number = request.findtext("{%s}vatNumber" % TYPES, "")
        entry = registered.get(country + number)
        name = escape(entry["name"]) if entry else "---"
        address = escape(entry["address"]) if entry else "---"
        self.answer(200, envelope(
            '<checkVatResponse xmlns="%s"><countryCode>%s</countryCode><vatNumber>%s</vatNumber>'
            '<requestDate>%s</requestDate><valid>%s</valid><name>%s</name><address>%s</address>'
            '</checkVatResponse>' % (TYPES, escape(country), escape(number), datetime.date.today().isoformat(),
                                     "true" if entry else "false", name, address)))

    def log_message(self, *args):
        pass


def envelope(content):
    return '<soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body>%s</soap:Body></soap:Envelope>' % content


def fault(code):
    return envelope("<soap:Fault><faultcode>soap:Server</faultcode><faultstring>%s</faultstring></soap:Fault>" % code)


server = ThreadingHTTPServer(("127.0.0.1", 0), Handler)
print(server.server_address[1], flush=True)
threading.Timer(lifetime, server.shutdown).start()
server.serve_forever()
