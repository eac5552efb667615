#!/usr/bin/python3
# Stand-in for the SMTP server that script e-mail is sent to. Listens on 127.0.0.1:2525 (env
# SMTP_PORT), takes HELO/EHLO, MAIL, RCPT, DATA, RSET, NOOP, QUIT, STARTTLS (with the stand-ins'
# certificate) and AUTH PLAIN/LOGIN (any credentials), and stores each message as received
# (headers, body, attachments) in $STUB_STATE/mail/<n>.eml.
import os, socketserver, ssl, threading, time

STATE = os.environ.get("STUB_STATE", "/tmp/nios-stubs")
MAILDIR = os.path.join(STATE, "mail")
LOCK = threading.Lock()
COUNT = [0]


class Handler(socketserver.StreamRequestHandler):
    def reply(self, line):
        self.wfile.write((line + "\r\n").encode())
        self.wfile.flush()

    def readline(self):
        raw = self.rfile.readline()
        return raw.decode("utf-8", "replace").rstrip("\r\n") if raw else None

    def handle(self):
        self.reply("220 localhost SMTP stand-in ready")
        sender, rcpts = None, []
        while True:
            line = self.readline()
            if line is None:
                return
            cmd = line[:4].upper()
            if cmd in ("HELO", "EHLO"):
                if cmd == "HELO":
                    self.reply("250 localhost")
                else:
                    self.reply("250-localhost")
                    if not isinstance(self.connection, ssl.SSLSocket):
                        self.reply("250-STARTTLS")
                    self.reply("250-AUTH PLAIN LOGIN")
                    self.reply("250 8BITMIME")
            elif cmd == "STAR":
                self.reply("220 Ready to start TLS")
                ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
                ctx.set_ciphers("DEFAULT:@SECLEVEL=0")  # Mono's SmtpClient may offer only old signatures
                ctx.load_cert_chain(os.path.join(STATE, "server.crt"), os.path.join(STATE, "server.key"))
                self.connection = ctx.wrap_socket(self.connection, server_side=True)
                self.rfile = self.connection.makefile("rb")
                self.wfile = self.connection.makefile("wb")
                sender, rcpts = None, []
            elif cmd == "AUTH":
                parts = line.split()
                if len(parts) > 1 and parts[1].upper() == "LOGIN":
                    if len(parts) == 2:
                        self.reply("334 VXNlcm5hbWU6")
                        self.readline()
                    self.reply("334 UGFzc3dvcmQ6")
                    self.readline()
                elif len(parts) == 2:
                    self.reply("334 ")
                    self.readline()
                self.reply("235 Authentication successful")
            elif cmd == "MAIL":
                sender, rcpts = line[10:].strip(), []
                self.reply("250 OK")
            elif cmd == "RCPT":
                if sender is None:
                    self.reply("503 MAIL first")
                else:
                    rcpts.append(line[8:].strip())
                    self.reply("250 OK")
            elif cmd == "DATA":
                if not rcpts:
                    self.reply("503 RCPT first")
                    continue
                self.reply("354 End data with <CR><LF>.<CR><LF>")
                data = []
                while True:
                    raw = self.rfile.readline()
                    if raw in (b".\r\n", b".\n", b""):
                        break
                    data.append(raw[1:] if raw.startswith(b".") else raw)
                with LOCK:
                    COUNT[0] += 1
                    name = "%d-%03d.eml" % (time.time() * 1000, COUNT[0])
                with open(os.path.join(MAILDIR, name), "wb") as f:
                    f.write(("X-Stub-Mail-From: %s\r\nX-Stub-Rcpt-To: %s\r\n" % (sender, ", ".join(rcpts))).encode())
                    f.write(b"".join(data))
                sender, rcpts = None, []
                self.reply("250 OK queued as " + name)
            elif cmd == "RSET":
                sender, rcpts = None, []
                self.reply("250 OK")
            elif cmd == "NOOP":
                self.reply("250 OK")
            elif cmd == "QUIT":
                self.reply("221 Bye")
                return
            else:
                self.reply("502 Command not implemented")


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


if __name__ == "__main__":
    os.makedirs(MAILDIR, exist_ok=True)
    Server(("127.0.0.1", int(os.environ.get("SMTP_PORT", "2525"))), Handler).serve_forever()
