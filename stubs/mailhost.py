# Mail host stand-in: starts Debian's aiosmtpd SMTP server on this machine with STARTTLS and a
# login that it accepts, keeping each message in a maildir (its Mailbox handler).
# Usage: python3 mailhost.py HOST PORT MAILDIR CERTFILE KEYFILE
import ssl
import sys
import threading

from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import SMTP, AuthResult

host, port, maildir, certfile, keyfile = sys.argv[1:6]
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(certfile, keyfile)
# Mono's TLS client needs the older protocols and ciphers that OpenSSL turns off by default.
context.minimum_version = ssl.TLSVersion.TLSv1
context.set_ciphers("DEFAULT@SECLEVEL=0")
# Mono sends an HTML body of plain ASCII as one line, longer than the 1,001 that aiosmtpd takes.
SMTP.line_length_limit = 1 << 20
controller = Controller(Mailbox(maildir), hostname=host, port=int(port), tls_context=context,
                        require_starttls=True, authenticator=lambda *login: AuthResult(success=True))
controller.start()
print("mail host listening on %s:%s, messages in %s" % (host, port, maildir), flush=True)
threading.Event().wait()
