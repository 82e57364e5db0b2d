#!/usr/bin/env python3
# Stand-in for the SMS gateway that MessageUtility.SendSMS (002_GeneralServiceBL) calls as
# http://{systemSMSServer}/?user=...&password=...&PhoneNumber=...&Text=...
# It is no real gateway: it answers on 127.0.0.1, refuses (401) a user or password other than
# the ones it was started with, and appends each accepted message to a file as one line:
#   <time>\t<PhoneNumber>\t<Text>
# Usage: sms_gateway.py <port> <user> <password> <record file>
import sys
from datetime import datetime
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit, parse_qs

port, user, password, record = int(sys.argv[1]), sys.argv[2], sys.argv[3], sys.argv[4]


class Gateway(BaseHTTPRequestHandler):
    def do_GET(self):
        q = {k: v[0] for k, v in parse_qs(urlsplit(self.path).query, keep_blank_values=True).items()}
        if q.get("user") != user or q.get("password") != password:
            self.send_response(401)
            self.end_headers()
            self.wfile.write(b"ERROR: wrong user or password")
            return
        with open(record, "a", encoding="utf-8") as f:
            f.write("%s\t%s\t%s\n" % (datetime.now().isoformat(timespec="seconds"),
                                      q.get("PhoneNumber", ""), q.get("Text", "").replace("\n", " ")))
        self.send_response(200)
        self.end_headers()
        self.wfile.write(b"OK")


ThreadingHTTPServer(("127.0.0.1", port), Gateway).serve_forever()
