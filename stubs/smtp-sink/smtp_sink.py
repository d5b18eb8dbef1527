#!/usr/bin/env python3
"""Stand-in for the site's mail server (SiteSettings.SMTPServer/SMTPPort): a plain SMTP sink.

Accepts every message on 127.0.0.1:2525 (or the port given) and keeps each one as a file
<n>.eml in the mail folder given (default /tmp/lora-suite/mail), with the envelope recipients
as X-Rcpt-To lines above the message. Nothing is relayed.
usage: smtp_sink.py [mail_folder] [port]
"""
import os, socketserver, sys, time

FOLDER = sys.argv[1] if len(sys.argv) > 1 else "/tmp/lora-suite/mail"
PORT = int(sys.argv[2]) if len(sys.argv) > 2 else 2525


class Session(socketserver.StreamRequestHandler):
    def reply(self, text):
        self.wfile.write((text + "\r\n").encode())

    def handle(self):
        self.reply("220 smtp-sink ready")
        sender, rcpts = "", []
        for raw in self.rfile:
            cmd = raw.decode("latin-1").rstrip("\r\n")
            verb = cmd[:4].upper()
            if verb in ("EHLO", "HELO"):
                self.reply("250 smtp-sink")
            elif verb == "MAIL":
                sender, rcpts = cmd[10:].strip(), []
                self.reply("250 OK")
            elif verb == "RCPT":
                rcpts.append(cmd[8:].strip())
                self.reply("250 OK")
            elif verb == "DATA":
                self.reply("354 End data with <CR><LF>.<CR><LF>")
                lines = []
                for line in self.rfile:
                    if line in (b".\r\n", b".\n"):
                        break
                    lines.append(line[1:] if line.startswith(b"..") else line)
                name = os.path.join(FOLDER, "%d-%d.eml" % (time.time() * 1000, os.getpid()))
                while os.path.exists(name):
                    name = name[:-4] + "_.eml"
                with open(name, "wb") as f:
                    f.write(("X-Mail-From: %s\r\n" % sender).encode())
                    for r in rcpts:
                        f.write(("X-Rcpt-To: %s\r\n" % r).encode())
                    f.write(b"".join(lines))
                self.reply("250 OK kept as " + os.path.basename(name))
            elif verb == "QUIT":
                self.reply("221 Bye")
                return
            elif verb in ("RSET", "NOOP"):
                self.reply("250 OK")
            else:
                self.reply("502 Command not implemented")


if __name__ == "__main__":
    os.makedirs(FOLDER, exist_ok=True)
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    with socketserver.ThreadingTCPServer(("127.0.0.1", PORT), Session) as server:
        server.serve_forever()
