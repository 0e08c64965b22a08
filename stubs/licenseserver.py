#!/usr/bin/env python3
"""Stand-in for the maker's licence server: the EvoLicWS SOAP web service that LansaTor's
registration wizard calls. It answers the SOAP 1.1 Register call and always refuses:
TRIALFAILED when UserName is empty (a trial request), else AUTHFAILED.

Usage: python3 stubs/licenseserver.py PORT   (listens on 127.0.0.1; prints the port once listening)
"""
import sys
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

SOAP = "http://schemas.xmlsoap.org/soap/envelope/"
NS = "http://melretro.com/licensing"


class Handler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def do_POST(self):
        body = self.rfile.read(int(self.headers["Content-Length"]))
        register = ET.fromstring(body).find(f"{{{SOAP}}}Body/{{{NS}}}Register")
        if register is None:
            self.answer(500, '<soap:Fault><faultcode>soap:Client</faultcode><faultstring>Unknown call</faultstring></soap:Fault>')
            return
        result = "AUTHFAILED" if register.findtext(f"{{{NS}}}UserName") else "TRIALFAILED"
        self.answer(200, f'<RegisterResponse xmlns="{NS}"><RegisterResult>{result}</RegisterResult></RegisterResponse>')

    def answer(self, status, content):
        data = (f'<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="{SOAP}">'
                f'<soap:Body>{content}</soap:Body></soap:Envelope>').encode()
        self.send_response(status)
        self.send_header("Content-Type", "text/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)


server = ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler)
print(server.server_address[1], flush=True)
server.serve_forever()
