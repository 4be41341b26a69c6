#!/usr/bin/env python3
# Stand-in for the Tarjeta Amiga card service that WinSocket's TAMIGA message posts to
# (UrlTarjetaAmiga). A card service is not rebuilt: every request is answered that the charge was
# not made, echoing the request's second comma-separated field as its reference.
# Usage: servidor.py PORT
import http.server
import sys


class Servicio(http.server.BaseHTTPRequestHandler):
    def do_POST(self):
        trama = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("utf-8")
        campos = trama.split(",")
        ref = campos[1] if len(campos) > 1 else "0"
        cuerpo = ("RECHAZADA,%s,Tarjeta Amiga: cargo no realizado" % ref).encode("utf-8")
        self.send_response(200)
        self.send_header("Content-Type", "text/plain; charset=utf-8")
        self.send_header("Content-Length", str(len(cuerpo)))
        self.end_headers()
        self.wfile.write(cuerpo)

    def log_message(self, formato, *args):
        pass


http.server.ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Servicio).serve_forever()
