#!/usr/bin/env python3
"""Stand-in for the access-control server that acAPI talks to through Spread.

Usage: acserver.py GROUP [port@host]   (GROUP is what callers put in DestinationPCName;
the daemon defaults to 4803@localhost)

It joins GROUP through the libtspd stand-in, answers every request that carries a SyncID with a
syncGetResult message on the group its AnswerID names, prints each command it receives with its
parameters, one a line, and sends every line typed on its standard input to the gui group as an
event, either as written when it starts with "<", or built from the form
    Cmd name=value name="value with spaces" ...
e.g.  TreatEvent Trn_Type=1 From_Name=Door1 Desc3="Ann Lee" Desc2=37
Controller versions, input status and memory occupation come from controllers.csv beside it.
"""
import csv
import ctypes
import datetime
import os
import shlex
import sys
import threading
import xml.etree.ElementTree as ET
from xml.sax.saxutils import escape

HERE = os.path.dirname(os.path.abspath(__file__))
MAX_MESSAGE = 140000
# ImportResults values of acAPI.API
UPDATE_SUCCESSFULLY, INSERT_SUCCESSFULLY, MANDATORY_FIELD_MISSING = 0, 1, 10

spread = ctypes.CDLL(os.path.join(HERE, "..", "spread", "libtspd.so"))
spread.SP_connect.argtypes = [ctypes.c_char_p, ctypes.c_char_p, ctypes.c_int, ctypes.c_int,
                              ctypes.POINTER(ctypes.c_int), ctypes.c_char_p]
spread.SP_join.argtypes = [ctypes.c_int, ctypes.c_char_p]
spread.SP_multicast.argtypes = [ctypes.c_int, ctypes.c_int, ctypes.c_char_p, ctypes.c_short,
                                ctypes.c_int, ctypes.c_char_p]
spread.SP_receive.argtypes = [ctypes.c_int, ctypes.POINTER(ctypes.c_int), ctypes.c_char_p, ctypes.c_int,
                              ctypes.POINTER(ctypes.c_int), ctypes.c_char_p, ctypes.POINTER(ctypes.c_short),
                              ctypes.POINTER(ctypes.c_int), ctypes.c_int, ctypes.c_char_p]

with open(os.path.join(HERE, "controllers.csv"), newline="") as f:
    controllers = {row["CtrID"]: row for row in csv.DictReader(l for l in f if not l.startswith("#"))}
cardholders = set()  # Numbers imported so far
polling = False
mbox = ctypes.c_int()


def send(group, text):
    data = text.encode("utf-8")
    return spread.SP_multicast(mbox, 32, group.encode(), 0, len(data), data)


def perform(cmd, fields):
    body = "".join("<%s>%s</%s>" % (k, escape(v), k) for k, v in fields)
    return "<perform><cmd>%s</cmd><param><query>%s</query></param></perform>" % (cmd, body)


def controller_value(query, column):
    row = controllers.get(query.findtext("CtrID", ""))
    return row[column] if row else ""


def answer(cmd, query):
    """The answer to a request that carries a SyncID, computed from the request."""
    global polling
    if cmd == "GetTimeDate":
        return datetime.datetime.now().strftime("%Y-%m-%d %H:%M:%S")
    if cmd == "isPollingNow":
        return "1" if polling else "0"
    if cmd in ("StartPolling", "StopPolling"):
        polling = cmd == "StartPolling"
        return "1" if polling else "0"
    if cmd == "ImportOneCardHolderXML":
        number = query.findtext("Number", "").strip()
        if not number or not query.findtext("Last_Name", "").strip():
            return str(MANDATORY_FIELD_MISSING)
        known = number in cardholders
        cardholders.add(number)
        return str(UPDATE_SUCCESSFULLY if known else INSERT_SUCCESSFULLY)
    columns = {"GetHardwareVersion": "HardwareVersion", "GetFirmareVersion": "FirmwareVersion",
               "GetDigitalInputStatus": "DigitalInputStatus", "GetMemoryOccupation": "MemoryOccupation"}
    if cmd in columns:
        return controller_value(query, columns[cmd])
    return ""


def handle(message):
    root = ET.fromstring(message)
    cmd = root.findtext("cmd", "")
    param = root.find("param")
    query = param[0] if param is not None and len(param) else ET.Element("query")
    words = [cmd]
    for e in query:
        value = e.get("myID", "") if e.tag == "AnswerID" else (e.text or "")
        words.append("%s=%s" % (e.tag, shlex.quote(value)))
    line = " ".join(words)
    sync_id = query.findtext("SyncID")
    if sync_id is None:
        print(line, flush=True)
        return
    result = answer(cmd, query)
    # Printed before the reply leaves, so a caller that has its answer finds the line written.
    print(line + " -> " + shlex.quote(result), flush=True)
    reply_to = query.find("AnswerID")
    if reply_to is not None and reply_to.get("myID"):
        send(reply_to.get("myID"), perform("syncGetResult", [("SyncID", sync_id), ("Answer", result)]))


def events_from_input():
    for line in sys.stdin:
        line = line.strip()
        if not line:
            continue
        if line.startswith("<"):
            message = line
        else:
            try:
                words = shlex.split(line)
            except ValueError as e:
                print("not sent: %s" % e, file=sys.stderr, flush=True)
                continue
            fields = [tuple(w.split("=", 1)) if "=" in w else (w, "") for w in words[1:]]
            if words[0] == "TreatEvent" and not any(k == "mDate" for k, _ in fields):
                fields.insert(0, ("mDate", datetime.datetime.now().strftime("%Y-%m-%d %H:%M:%S")))
            message = perform(words[0], fields)
        r = send("gui", message)
        print("sent to gui (%d): %s" % (r, message), file=sys.stderr, flush=True)


def main():
    if len(sys.argv) < 2:
        sys.exit(__doc__)
    group = sys.argv[1]
    config = sys.argv[2] if len(sys.argv) > 2 else "4803@localhost"
    private_group = ctypes.create_string_buffer(33)
    r = spread.SP_connect(config.encode(), b"acserver", 0, 0, ctypes.byref(mbox), private_group)
    if r != 1:
        sys.exit("SP_connect %s failed: %d" % (config, r))
    if spread.SP_join(mbox, group.encode()) != 0:
        sys.exit("SP_join %s failed" % group)
    # The daemon takes a connection's frames in order: the join holds once this comes back.
    joined = "<joined/>"
    send(group, joined)

    service, num_groups, mess_type, endian = ctypes.c_int(), ctypes.c_int(), ctypes.c_short(), ctypes.c_int()
    sender, groups = ctypes.create_string_buffer(33), ctypes.create_string_buffer(33)
    buf = ctypes.create_string_buffer(MAX_MESSAGE + 1)
    while True:
        n = spread.SP_receive(mbox, ctypes.byref(service), sender, 1, ctypes.byref(num_groups), groups,
                              ctypes.byref(mess_type), ctypes.byref(endian), MAX_MESSAGE, buf)
        if n < 0:
            sys.exit("SP_receive failed: %d" % n)
        if buf.raw[:n] == joined.encode():
            print("acserver joined %s on %s" % (group, config), flush=True)
            threading.Thread(target=events_from_input, daemon=True).start()
            continue
        try:
            handle(buf.raw[:n].decode("utf-8", errors="replace"))
        except ET.ParseError as e:
            print("not understood (%s): %s" % (e, buf.raw[:n]), file=sys.stderr, flush=True)


if __name__ == "__main__":
    try:
        main()
    except KeyboardInterrupt:
        pass
