#!/usr/bin/env python3
"""Stand-in for the Spread daemon: a relay that delivers each multicast to every member of its group.

Usage: spreadd.py [port@host]   (default 4803@localhost, the configuration acAPI uses)
Clients are the libtspd stand-in (libtspd.c), which describes the frames spoken here.
"""
import asyncio
import socket
import struct
import sys

groups = {}  # group name -> set of member connections


class Member:
    def __init__(self, writer):
        self.writer = writer
        self.private_group = None
        self.groups = set()

    def send(self, frame):
        if not self.writer.is_closing():
            self.writer.write(struct.pack(">I", len(frame)) + frame)


def deliver(sender, frame):
    service, mess_type = frame[1:5], frame[5:7]
    group, _, message = frame[7:].partition(b"\0")
    out = b"M" + service + mess_type + sender.private_group.encode() + b"\0" + group + b"\0" + message
    for member in list(groups.get(group.decode(errors="replace"), ())):
        member.send(out)


async def serve(reader, writer, host):
    member = Member(writer)
    try:
        while True:
            size = struct.unpack(">I", await reader.readexactly(4))[0]
            frame = await reader.readexactly(size)
            kind = frame[:1]
            if kind == b"C":
                member.private_group = ("#" + frame[1:].decode(errors="replace") + "#" + host)[:31]
                member.send(b"A" + member.private_group.encode())
            elif member.private_group is None:
                break
            elif kind == b"J":
                name = frame[1:].decode(errors="replace")
                groups.setdefault(name, set()).add(member)
                member.groups.add(name)
            elif kind == b"L":
                name = frame[1:].decode(errors="replace")
                groups.get(name, set()).discard(member)
                member.groups.discard(name)
            elif kind == b"M" and len(frame) >= 8:
                deliver(member, frame)
    except (asyncio.IncompleteReadError, ConnectionError):
        pass
    finally:
        for name in member.groups:
            groups.get(name, set()).discard(member)
        writer.close()


async def main():
    config = sys.argv[1] if len(sys.argv) > 1 else "4803@localhost"
    port, _, host = config.partition("@")
    host = host or "localhost"
    address = socket.gethostbyname(host)
    server = await asyncio.start_server(lambda r, w: serve(r, w, host), address, int(port))
    print("spread stand-in relaying on %s:%s" % (address, port), flush=True)
    async with server:
        await server.serve_forever()


if __name__ == "__main__":
    try:
        asyncio.run(main())
    except KeyboardInterrupt:
        pass
