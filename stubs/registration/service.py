#!/usr/bin/env python3
"""Stand-in for the vendor's registration service (processSoap), which can't be had here.

A SOAP 1.1 server on 127.0.0.1 (port from the first argument, default 8082). It decodes an
AddUser request, prints each registration that arrived as one line (the fields in arrival order)
and answers AddUserResponse with AddUserResult false: like the licence server it stands for, it
always refuses. Anything that isn't an AddUser gets a SOAP fault.
"""
import json
import sys
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, HTTPServer

SOAP = 'http://schemas.xmlsoap.org/soap/envelope/'
NS = 'http://processing.dorsabex.org/'
ENVELOPE = '<s:Envelope xmlns:s="%s"><s:Body>%%s</s:Body></s:Envelope>' % SOAP
REFUSED = '<AddUserResponse xmlns="%s"><AddUserResult>false</AddUserResult></AddUserResponse>' % NS
FAULT = '<s:Fault><faultcode>s:Client</faultcode><faultstring>%s</faultstring></s:Fault>'


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get('Content-Length', 0)))
        action = self.headers.get('SOAPAction', '').strip('"')
        try:
            request = ET.fromstring(body).find('{%s}Body' % SOAP)[0]
        except (ET.ParseError, TypeError, IndexError):
            request = None
        if action != NS + 'AddUser' or request is None or request.tag != '{%s}AddUser' % NS:
            return self.answer(500, FAULT % 'Only AddUser is served here.')
        fields = {child.tag.split('}')[-1]: child.text or '' for child in request}
        print('AddUser ' + json.dumps(fields), flush=True)
        self.answer(200, REFUSED)

    def do_GET(self):
        self.answer(500, FAULT % 'Only AddUser is served here.')

    def answer(self, status, content):
        data = (ENVELOPE % content).encode('utf-8')
        self.send_response(status)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def log_message(self, *args):
        pass


if __name__ == '__main__':
    port = int(sys.argv[1]) if len(sys.argv) > 1 else 8082
    print('registration stand-in listening on 127.0.0.1:%d' % port, flush=True)
    HTTPServer(('127.0.0.1', port), Handler).serve_forever()
