# SMTP sink for the tests and a set-up server: accepts every message on 127.0.0.1:<port> and
# stores each as an .eml file in <folder>. Usage: python3 smtpsink.py <port> <folder>
import asyncore, os, smtpd, sys, time, warnings
warnings.simplefilter("ignore", DeprecationWarning)

class Sink(smtpd.SMTPServer):
    def process_message(self, peer, mailfrom, rcpttos, data, **kwargs):
        os.makedirs(sys.argv[2], exist_ok=True)
        name = os.path.join(sys.argv[2], "%d-%d.eml" % (time.time() * 1000000, os.getpid()))
        with open(name, "wb") as f:
            f.write(data if isinstance(data, bytes) else data.encode("utf-8"))

Sink(("127.0.0.1", int(sys.argv[1])), None, decode_data=False)
asyncore.loop()
