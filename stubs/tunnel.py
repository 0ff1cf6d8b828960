"""Shared by the stand-ins that are reached as an HTTP proxy (einvoicing.py, servicepage.py): a request
handler that answers CONNECT for the hosts of its contexts, then speaks TLS for that host, and logs nothing."""
import socketserver
import ssl
from http.server import BaseHTTPRequestHandler


class TunnelHandler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"
    contexts = {}  # host -> ssl.SSLContext, set by the stand-in
    host = None

    def do_CONNECT(self):
        host = self.path.rsplit(":", 1)[0]
        if host not in self.contexts:
            self.send_error(403)
            return
        self.send_response(200, "Connection established")
        self.end_headers()
        try:
            self.connection = self.contexts[host].wrap_socket(self.connection, server_side=True)
        except (ssl.SSLError, OSError):
            self.close_connection = True
            return
        self.rfile = self.connection.makefile("rb")
        self.wfile = socketserver._SocketWriter(self.connection)
        self.host = host
        self.close_connection = False

    def log_message(self, *args):
        pass
