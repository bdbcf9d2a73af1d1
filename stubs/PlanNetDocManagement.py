#!/usr/bin/env python3
"""Stand-in for the remote PlanNetDocManagement SOAP web service, which can't be had here.

It answers the two operations of DSUploadService's proxy (RDMWebService.PlanNetDocManagement),
StartService and HelloWorld, as SOAP 1.1 document/literal in the proxy's namespace, on
127.0.0.1:PORT at any path, and prints each call it gets. It does none of the remote work.

Usage: python3 PlanNetDocManagement.py PORT
"""
import datetime
import sys
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, HTTPServer

NS = 'http://tempuri.org/RDM_WebService/PlanNetDocManagement'
SOAP = 'http://schemas.xmlsoap.org/soap/envelope/'
RESULTS = {'StartService': '', 'HelloWorld': '<HelloWorldResult>Hello World</HelloWorldResult>'}


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def do_POST(self):
        envelope = ET.fromstring(self.rfile.read(int(self.headers['Content-Length'])))
        call = envelope.find(f'{{{SOAP}}}Body')[0].tag
        name = call.replace(f'{{{NS}}}', '')
        print(datetime.datetime.now().isoformat(' ', 'seconds'), name, flush=True)
        if name in RESULTS:
            status, content = 200, f'<{name}Response xmlns="{NS}">{RESULTS[name]}</{name}Response>'
        else:
            status, content = 500, (f'<soap:Fault><faultcode>soap:Client</faultcode>'
                                    f'<faultstring>Unknown operation {call}</faultstring></soap:Fault>')
        data = (f'<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="{SOAP}">'
                f'<soap:Body>{content}</soap:Body></soap:Envelope>').encode()
        self.send_response(status)
        self.send_header('Content-Type', 'text/xml; charset=utf-8')
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def log_message(self, *args):
        pass


HTTPServer(('127.0.0.1', int(sys.argv[1])), Handler).serve_forever()
