"""Stand-in for a mail provider's SMTP server, for tries and tests on 127.0.0.1.

python3 smtp_server.py [port=2525] [folder=./mail]: takes every message (no TLS; AUTH accepted as given)
and writes it, as received, to folder/<n>.eml.
"""
import os, socketserver, sys, time

PORT = int(sys.argv[1]) if len(sys.argv) > 1 else 2525
FOLDER = sys.argv[2] if len(sys.argv) > 2 else "mail"


class Session(socketserver.StreamRequestHandler):
    def say(self, text):
        self.wfile.write((text + "\r\n").encode())

    def handle(self):
        self.say("220 127.0.0.1 SMTP stand-in")
        while line := self.rfile.readline():
            verb = line.decode("utf-8", "replace").strip().split(" ")[0].upper()
            if verb == "EHLO":
                self.say("250-127.0.0.1\r\n250-AUTH LOGIN PLAIN\r\n250 8BITMIME")
            elif verb == "AUTH":
                args = line.split()[1:]
                if args[0].upper() == b"LOGIN":
                    for _ in range(2 - len(args[1:])):
                        self.say("334 ")
                        self.rfile.readline()
                elif len(args) == 1:
                    self.say("334 ")
                    self.rfile.readline()
                self.say("235 accepted")
            elif verb == "DATA":
                self.say("354 end with .")
                data = b""
                while (chunk := self.rfile.readline()) not in (b".\r\n", b".\n", b""):
                    data += chunk[1:] if chunk.startswith(b"..") else chunk
                os.makedirs(FOLDER, exist_ok=True)
                with open(os.path.join(FOLDER, "%d.eml" % time.time_ns()), "wb") as f:
                    f.write(data)
                self.say("250 queued")
            elif verb == "QUIT":
                self.say("221 bye")
                return
            else:  # HELO, MAIL, RCPT, RSET, NOOP
                self.say("250 ok")


socketserver.ThreadingTCPServer.allow_reuse_address = True
with socketserver.ThreadingTCPServer(("127.0.0.1", PORT), Session) as server:
    print("SMTP stand-in on 127.0.0.1:%d, messages in %s" % (PORT, os.path.abspath(FOLDER)), flush=True)
    server.serve_forever()
