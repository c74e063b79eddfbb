"""Stand-in for the agency's SMTP relay: a local SMTP server on 127.0.0.1 that requires STARTTLS,
built on Debian's python3-aiosmtpd, and keeps every message it receives in a Maildir folder.

    /usr/bin/python3 stubs/smtp/server.py PORT MAILDIR CERT.pem KEY.pem

Mono's own TLS offers only older signature algorithms, so the server's OpenSSL security level
is lowered to let it connect.
"""
import asyncio
import ssl
import sys

from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox

port, maildir, cert, key = int(sys.argv[1]), sys.argv[2], sys.argv[3], sys.argv[4]
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(cert, key)
context.set_ciphers("DEFAULT:@SECLEVEL=0")
context.minimum_version = ssl.TLSVersion.TLSv1
controller = Controller(Mailbox(maildir), hostname="127.0.0.1", port=port,
                        tls_context=context, require_starttls=True)
controller.start()
print("SMTP stand-in listening on 127.0.0.1:%d, mail in %s" % (port, maildir), flush=True)
try:
    asyncio.new_event_loop().run_forever()
finally:
    controller.stop()
