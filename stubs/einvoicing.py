#!/usr/bin/env python3
"""Stand-in for the two e-invoicing services that SVC calls, which can't be had here:
Ibanity's e-invoicing API (https://api.ibanity.com) and CodaBox v2 (https://api.codabox.com/v2
and its sandbox https://sandbox-api.codabox.com/v2). It listens on 127.0.0.1 and is reached as
an HTTP proxy through Mono's http_proxy variable: it answers CONNECT and speaks TLS for the
requested host with the certificate it is given. Ibanity asks for a client certificate signed by
the given authority.

Its accounts and data come from a JSON file:
  {"ibanity": {"client_id": "...", "client_secret": "...", "suppliers": {"<id>": {...}},
               "customers": ["9925:BE0123456789", ...]},
   "codabox": {"user": "...", "password": "...", "company_token": "...", "test_company_token": "...",
               "licences": ["..."], "receivers": ["9925:BE0123456789", ...]}}
What is uploaded is kept, so that the status calls answer from it. A wrong token or wrong
credentials are refused with 401 and an error body.

  einvoicing.py <accounts.json> <server cert.pem> <server key.pem> <client CA.pem> [seconds to live]
It prints the port it listens on, and stops by itself after the given time (600 s by default).
"""
import base64
import datetime
import json
import re
import secrets
import ssl
import sys
import threading
import uuid
from http.server import ThreadingHTTPServer
from tunnel import TunnelHandler

with open(sys.argv[1], encoding="utf-8") as f:
    accounts = json.load(f)
server_cert, server_key, client_ca = sys.argv[2:5]
lifetime = float(sys.argv[5]) if len(sys.argv) > 5 else 600

IBANITY, CODABOX, SANDBOX = "api.ibanity.com", "api.codabox.com", "sandbox-api.codabox.com"
tokens = set()
documents = {}       # Ibanity: id -> document; CodaBox: (host, id) -> document
lock = threading.Lock()


def tls_context(client_certificate):
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.minimum_version = ssl.TLSVersion.TLSv1_2
    context.maximum_version = ssl.TLSVersion.TLSv1_2
    context.load_cert_chain(server_cert, server_key)
    if client_certificate:
        context.verify_mode = ssl.CERT_REQUIRED
        context.load_verify_locations(client_ca)
    return context


contexts = {IBANITY: tls_context(True), CODABOX: tls_context(False), SANDBOX: tls_context(False)}


def now():
    return datetime.datetime.now(datetime.timezone.utc).isoformat()


class Handler(TunnelHandler):
    contexts = contexts

    def answer(self, status, body, headers=()):
        data = json.dumps(body).encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", "application/vnd.api+json" if self.host == IBANITY else "application/json")
        self.send_header("Content-Length", str(len(data)))
        for name, value in headers:
            self.send_header(name, value)
        self.end_headers()
        self.wfile.write(data)

    def body(self):
        return self.rfile.read(int(self.headers.get("Content-Length") or 0))

    def do_GET(self):
        self.dispatch("GET", b"")

    def do_POST(self):
        self.dispatch("POST", self.body())

    def dispatch(self, method, body):
        if self.host == IBANITY:
            self.ibanity(method, self.path, body)
        elif self.host in (CODABOX, SANDBOX):
            self.codabox(method, self.path, body)
        else:
            self.answer(404, {"error": "not found"})

    # Ibanity e-invoicing

    def ibanity_error(self, status, code, detail):
        self.answer(status, {"errors": [{"code": code, "detail": detail}]})

    def ibanity(self, method, path, body):
        config = accounts["ibanity"]
        if method == "POST" and path == "/einvoicing/oauth2/token":
            expected = base64.b64encode((config["client_id"] + ":" + config["client_secret"]).encode()).decode()
            if self.headers.get("Authorization") != "Basic " + expected:
                return self.answer(401, {"error": "invalid_client"})
            if body.decode() != "grant_type=client_credentials":
                return self.answer(400, {"error": "unsupported_grant_type"})
            token = secrets.token_urlsafe(32)
            tokens.add(token)
            return self.answer(200, {"access_token": token, "expires_in": 300, "token_type": "bearer"})
        authorization = self.headers.get("Authorization", "")
        if not authorization.startswith("Bearer ") or authorization[7:] not in tokens:
            return self.ibanity_error(401, "invalidToken", "The access token is not valid.")

        if method == "POST" and path == "/einvoicing/peppol/customer-searches":
            reference = json.loads(body)["data"]["attributes"]["customerReference"]
            if reference not in config["customers"]:
                return self.ibanity_error(404, "resourceNotFound", "No Peppol participant " + reference)
            return self.answer(200, {"data": {"type": "peppolCustomerSearch", "id": str(uuid.uuid4()), "attributes": {
                "customerReference": reference,
                "supportedDocumentFormats": [{"rootNamespace": "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"},
                                             {"rootNamespace": "urn:oasis:names:specification:ubl:schema:xsd:CreditNote-2"}]}}})
        match = re.fullmatch(r"/einvoicing/suppliers/([^/]+)", path)
        if method == "GET" and match:
            supplier = config["suppliers"].get(match.group(1))
            if supplier is None:
                return self.ibanity_error(404, "resourceNotFound", "No supplier " + match.group(1))
            return self.answer(200, {"data": {"type": "supplier", "id": match.group(1), "attributes": supplier}})
        match = re.fullmatch(r"/einvoicing/peppol/suppliers/([^/]+)/(invoices|credit-notes)(?:/([^/]+))?", path)
        if match:
            supplier, kind, document = match.groups()
            kind_type = "peppolInvoice" if kind == "invoices" else "peppolCreditNote"
            if supplier not in config["suppliers"]:
                return self.ibanity_error(404, "resourceNotFound", "No supplier " + supplier)
            if method == "POST" and document is None:
                if not body.lstrip().startswith(b"<"):
                    return self.ibanity_error(400, "invalidDocument", "The document is not XML.")
                new_id = str(uuid.uuid4())
                with lock:
                    documents[new_id] = {"supplier": supplier, "type": kind_type, "status": "created", "createdAt": now(),
                                         "filename": self.headers.get("Content-Disposition", "")}
                return self.answer(201, {"data": {"type": kind_type, "id": new_id,
                                                  "attributes": {"status": "created", "createdAt": documents[new_id]["createdAt"]}}})
            if method == "GET" and document is not None:
                found = documents.get(document)
                if found is None or found["supplier"] != supplier or found["type"] != kind_type:
                    return self.ibanity_error(404, "resourceNotFound", "No document " + document)
                return self.answer(200, {"data": {"type": kind_type, "id": document,
                                                  "attributes": {"status": found["status"], "createdAt": found["createdAt"]}}})
        self.ibanity_error(404, "resourceNotFound", "Unknown resource")

    # CodaBox v2

    def codabox(self, method, path, body):
        config = accounts["codabox"]
        expected = base64.b64encode((config["user"] + ":" + config["password"]).encode()).decode()
        if self.headers.get("Authorization") != "Basic " + expected:
            return self.answer(401, {"detail": "Invalid username/password."}, [("WWW-Authenticate", 'Basic realm="api"')])
        token = config["test_company_token"] if self.host == SANDBOX else config["company_token"]
        if self.headers.get("X-Software-Company") != token:
            return self.answer(401, {"detail": "Invalid software company token."})

        if method == "POST" and path == "/v2/peppol/receiver/check-presence/":
            request = json.loads(body)
            reference = request["scheme_id"] + ":" + request["value"]
            return self.answer(200, {"scheme_id": request["scheme_id"], "value": request["value"],
                                     "present": reference in config["receivers"]})
        match = re.fullmatch(r"/v2/peppol/licences/([^/]+)/upload/", path)
        if method == "POST" and match:
            if match.group(1) not in config["licences"]:
                return self.answer(404, {"detail": "Not found."})
            upload = re.search(rb'filename="([^"]*)"\r\nContent-Type: [^\r]*\r\n\r\n(.*)\r?\n--', body, re.S)
            if upload is None or not upload.group(2).lstrip().startswith(b"<"):
                return self.answer(400, {"detail": "No UBL file."})
            new_id = str(uuid.uuid4())
            document = {"id": new_id, "licence": match.group(1), "filename": upload.group(1).decode(),
                        "status": "pending", "created": now()}
            with lock:
                documents[(self.host, new_id)] = document
            return self.answer(201, document)
        match = re.fullmatch(r"/v2/peppol/ubl/([^/]+)/", path)
        if method == "GET" and match:
            document = documents.get((self.host, match.group(1)))
            if document is None:
                return self.answer(404, {"detail": "Not found."})
            return self.answer(200, document)
        self.answer(404, {"detail": "Not found."})


server = ThreadingHTTPServer(("127.0.0.1", 0), Handler)
print(server.server_address[1], flush=True)
threading.Timer(lifetime, server.shutdown).start()
server.serve_forever()
