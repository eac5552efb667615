#!/usr/bin/python3
# Stand-in for the SMTP server that script e-mail is sent to, on Debian's python3-aiosmtpd. Listens on
# 127.0.0.1:2525 (env SMTP_PORT), offers STARTTLS with the stand-ins' certificate and AUTH (any
# credentials), and stores each message in the Maildir $STUB_STATE/mail (messages in mail/new).
import os, ssl, time
from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import AuthResult

STATE = os.environ.get("STUB_STATE", "/tmp/nios-stubs")

if __name__ == "__main__":
    tls = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    tls.set_ciphers("DEFAULT:@SECLEVEL=0")  # Mono's SmtpClient may offer only old signatures
    tls.load_cert_chain(os.path.join(STATE, "server.crt"), os.path.join(STATE, "server.key"))
    Controller(Mailbox(os.path.join(STATE, "mail")), hostname="127.0.0.1", port=int(os.environ.get("SMTP_PORT", "2525")),
               tls_context=tls, authenticator=lambda *args: AuthResult(success=True), auth_require_tls=False).start()
    while True:
        time.sleep(3600)
