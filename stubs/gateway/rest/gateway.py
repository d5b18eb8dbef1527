#!/usr/bin/env python3
# Stand-in for the LoRa gateway's HTTPS REST API (used by 008 LoRa_IND_DeviceImporter and 012's gateway check).
# GET /api/login?username=..&password=.. checks them against gateway.ini and sets a session cookie;
# PUT /api/loraNetwork/lora keeps {"frequencySubBand":N} in the running settings (session needed);
# POST /api/command/save writes the running settings to $GATEWAY_STATE/lora.json (session needed).
import configparser, http.server, json, os, secrets, ssl, sys
from urllib.parse import urlsplit, parse_qs

here = os.path.dirname(os.path.abspath(__file__))
settings = configparser.ConfigParser()
settings.read(os.path.join(here, "gateway.ini"))
user = settings["gateway"]["username"]
password = settings["gateway"]["password"]
state = os.environ.get("GATEWAY_STATE", "/tmp/lora-suite/gateway")
sessions = set()
running = {"frequencySubBand": int(settings["gateway"]["frequencySubBand"])}
saved = os.path.join(state, "lora.json")
if os.path.exists(saved):
    running = json.load(open(saved))


class Handler(http.server.BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"

    def reply(self, code, body, cookie=None):
        data = json.dumps(body).encode()
        self.send_response(code)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(data)))
        if cookie:
            self.send_header("Set-Cookie", "session=" + cookie + "; Path=/api")
        self.end_headers()
        self.wfile.write(data)

    def body(self):
        return self.rfile.read(int(self.headers.get("Content-Length") or 0))

    def signed_in(self):
        cookies = dict(c.strip().split("=", 1) for c in (self.headers.get("Cookie") or "").split(";") if "=" in c)
        return cookies.get("session") in sessions

    def do_GET(self):
        url = urlsplit(self.path)
        if url.path != "/api/login":
            return self.reply(404, {"error": "not found"})
        query = parse_qs(url.query)
        if query.get("username", [""])[0] == user and query.get("password", [""])[0] == password:
            token = secrets.token_hex(16)
            sessions.add(token)
            return self.reply(200, {"result": "logged in"}, token)
        self.reply(401, {"error": "wrong username or password"})

    def do_PUT(self):
        data = self.body()
        if urlsplit(self.path).path != "/api/loraNetwork/lora":
            return self.reply(404, {"error": "not found"})
        if not self.signed_in():
            return self.reply(401, {"error": "login first"})
        try:
            running["frequencySubBand"] = int(json.loads(data)["frequencySubBand"])
        except (ValueError, KeyError, TypeError):
            return self.reply(400, {"error": "frequencySubBand expected"})
        self.reply(200, running)

    def do_POST(self):
        self.body()
        if urlsplit(self.path).path != "/api/command/save":
            return self.reply(404, {"error": "not found"})
        if not self.signed_in():
            return self.reply(401, {"error": "login first"})
        with open(saved, "w") as f:
            json.dump(running, f)
        self.reply(200, {"result": "saved"})


os.makedirs(state, exist_ok=True)
server = http.server.ThreadingHTTPServer(("127.0.0.1", int(os.environ.get("GATEWAY_PORT", "8443"))), Handler)
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(sys.argv[1], sys.argv[2])
server.socket = context.wrap_socket(server.socket, server_side=True)
server.serve_forever()
