#!/usr/bin/env python3
"""Stand-in for the TALVITRA SOAP web service that WGRSMSService (002) calls.

Serves SOAP 1.1 GetSMSCommand and UpdateSMSCommand on 127.0.0.1:8090 (or the port given). The
client's URL is fixed in Service.vb; it reaches this stand-in through the proxy setting
(HKLM\\Software\\Contoso\\ProxyString), so requests arrive proxy-style ("POST http://host/...").
Pending commands are kept in a text file (default /tmp/lora-suite/talvitra-commands.txt) that a run
or test writes, one command a line: "<SiteID><TAB><key>?<CMD>?<phone>,<node>[,<hours>]" or
"<SiteID><TAB><key>??<phone>".
  GetSMSCommand(SiteID, Data)    -> the site's pending commands joined by ";"
  UpdateSMSCommand(SiteID, Data) -> removes the site's commands that Data names ("?CMD?phone,node"
                                    or "??phone", i.e. the command without its key and hours);
                                    returns how many were removed
usage: talvitra_ws.py [commands_file] [port]
"""
import http.server, sys, threading
import xml.etree.ElementTree as ET
from urllib.parse import urlparse
from xml.sax.saxutils import escape

FILE = sys.argv[1] if len(sys.argv) > 1 else "/tmp/lora-suite/talvitra-commands.txt"
PORT = int(sys.argv[2]) if len(sys.argv) > 2 else 8090
NS = "http://JalviNix/TALVITRAWebService/"
LOCK = threading.Lock()


def read_commands():
    try:
        with open(FILE) as f:
            return [l.rstrip("\n").split("\t", 1) for l in f if "\t" in l]
    except FileNotFoundError:
        return []


def get_sms_command(site, data):
    return ";".join(c for s, c in read_commands() if s.strip() == site)


def update_sms_command(site, data):
    keep, removed = [], 0
    for s, c in read_commands():
        rest = c[c.find("?"):]                    # the command without its key
        if s.strip() == site and (rest == data or rest.startswith(data + ",")):
            removed += 1
        else:
            keep.append(s + "\t" + c + "\n")
    with open(FILE, "w") as f:
        f.writelines(keep)
    return removed


OPERATIONS = {"GetSMSCommand": get_sms_command, "UpdateSMSCommand": update_sms_command}


class Handler(http.server.BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def send(self, status, body):
        data = body.encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", "text/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        envelope = '<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body>%s</soap:Body></soap:Envelope>'
        try:
            if not urlparse(self.path).path.lower().endswith("/talvitrawebservice/service.asmx"):
                raise ValueError("no service at " + self.path)
            call = ET.fromstring(body).find("{http://schemas.xmlsoap.org/soap/envelope/}Body")[0]
            name = call.tag.replace("{%s}" % NS, "")
            args = {c.tag.replace("{%s}" % NS, ""): (c.text or "") for c in call}
            with LOCK:
                result = OPERATIONS[name](args.get("SiteID", ""), args.get("Data", ""))
            self.send(200, envelope % ('<%sResponse xmlns="%s"><%sResult>%s</%sResult></%sResponse>'
                                       % (name, NS, name, escape(str(result)), name, name)))
        except Exception as e:
            self.send(500, envelope % ("<soap:Fault><faultcode>soap:Client</faultcode><faultstring>%s</faultstring></soap:Fault>"
                                       % escape(repr(e))))


if __name__ == "__main__":
    http.server.ThreadingHTTPServer(("127.0.0.1", PORT), Handler).serve_forever()
