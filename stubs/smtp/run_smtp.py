#!/usr/bin/python3
"""Stands in for the outgoing mail server of the dunning mails (MailKit: StartTls + Authenticate in
EFDBConnection/WpfInventoryCommonServices myMailClient.cs; System.Net.Mail with EnableSsl in InventoryDBLib
logicMahnwesen.vb).
A local SMTP server (Debian's python3-aiosmtpd) on loopback with STARTTLS and AUTH PLAIN/LOGIN,
both required; every mail received is saved as <maildir>/<n>.eml.

Usage: /usr/bin/python3 run_smtp.py --port 2525 --maildir DIR [--host 127.0.0.1]
         [--certdir CDIR | --cert cert.pem --key key.pem] [--user U --password P]
Without --cert/--key, CDIR (default DIR)/smtp-cert.pem and smtp-key.pem are used, made first with
openssl when missing: a self-signed certificate for localhost/127.0.0.1 that the client has to trust
(under Mono: cert-sync --user CDIR/smtp-cert.pem; clients connect to "localhost", the name MailKit
checks). Without --user any login is accepted.
Stops on SIGTERM/SIGINT."""
import argparse, logging, os, signal, ssl, subprocess, threading, warnings
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult, LoginPassword


class SaveHandler:
    def __init__(self, maildir):
        self.maildir, self.lock = maildir, threading.Lock()
        self.count = len([f for f in os.listdir(maildir) if f.endswith(".eml")])

    async def handle_DATA(self, server, session, envelope):
        with self.lock:
            self.count += 1
            name = os.path.join(self.maildir, "%d.eml" % self.count)
        with open(name + ".tmp", "wb") as f:
            f.write(envelope.original_content or envelope.content)
        os.replace(name + ".tmp", name)   # readers never see a half-written mail
        print("mail %s from %s to %s" % (name, envelope.mail_from, ",".join(envelope.rcpt_tos)), flush=True)
        return "250 Message accepted for delivery"


def main():
    logging.getLogger("mail.log").setLevel(logging.ERROR)  # aiosmtpd 1.4 warns about its own login_data
    p = argparse.ArgumentParser()
    p.add_argument("--host", default="127.0.0.1")
    p.add_argument("--port", type=int, default=2525)
    p.add_argument("--maildir", required=True)
    p.add_argument("--cert"), p.add_argument("--key"), p.add_argument("--certdir")
    p.add_argument("--user"), p.add_argument("--password")
    a = p.parse_args()
    os.makedirs(a.maildir, exist_ok=True)
    cert, key = a.cert, a.key
    if not cert:
        certdir = a.certdir or a.maildir
        os.makedirs(certdir, exist_ok=True)
        cert, key = os.path.join(certdir, "smtp-cert.pem"), os.path.join(certdir, "smtp-key.pem")
    if not os.path.exists(cert):
        subprocess.run(["openssl", "req", "-x509", "-newkey", "rsa:2048", "-nodes", "-days", "3650",
                        "-keyout", key, "-out", cert, "-subj", "/CN=localhost",
                        "-addext", "subjectAltName=DNS:localhost,IP:127.0.0.1"],
                       check=True, stdout=subprocess.DEVNULL, stderr=subprocess.DEVNULL)
    ctx = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
    ctx.load_cert_chain(cert, key)
    # Mono's System.Net.Mail (used by InventoryDBLib) offers only old protocol versions and SHA-1 signature algorithms
    warnings.simplefilter("ignore", DeprecationWarning)
    ctx.minimum_version = ssl.TLSVersion.TLSv1
    ctx.set_ciphers("DEFAULT:@SECLEVEL=0")

    def authenticator(server, session, envelope, mechanism, auth_data):
        ok = isinstance(auth_data, LoginPassword) and (
            a.user is None or (auth_data.login.decode() == a.user and auth_data.password.decode() == a.password))
        return AuthResult(success=ok, handled=False)

    ctl = Controller(SaveHandler(a.maildir), hostname=a.host, port=a.port, tls_context=ctx,
                     require_starttls=True, authenticator=authenticator, auth_required=True,
                     auth_require_tls=True)
    ctl.start()
    print("smtp listening on %s:%d, mails to %s, cert %s" % (a.host, a.port, a.maildir, cert), flush=True)
    stop = threading.Event()
    signal.signal(signal.SIGTERM, lambda *_: stop.set())
    signal.signal(signal.SIGINT, lambda *_: stop.set())
    stop.wait()
    ctl.stop()


if __name__ == "__main__":
    main()
