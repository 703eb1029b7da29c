#!/usr/bin/python3
"""Stand-in for the message server (CMS) that the Telnet session talks to.

Listens on 127.0.0.1: port 8772 runs the server side of a B2 session as Telnet.vb's client
expects it (Callsign and Password prompts, a ";PQ:" challenge, its SID and a ">" prompt, then
turns of "FC EM" proposals with "F> HH" checksums, "FS" answers, binary blocks with checksums,
"FF" and "FQ"); port 8775, and a first line "#" on 8772, answer the server probe with a line
that starts with "#".

Messages are kept in a queue folder, one folder per addressee: what a client sends is
decompressed (netlzh32, CRC checked), its header read, and the uncompressed B2 message written
to QUEUE/<addressee>/<MID>.b2 for each To and Cc address. What is queued for the callsign that
logs in is proposed to it; a message the client takes, or already has, leaves the queue. A file
dropped into a queue folder in the same B2 form is delivered the same way.

A ";PR:" answer is checked (same rule as stubs/native/VBSUPPORT.c) for the callsigns given a
password with --password CALL=PASSWORD; others log in without one.

Usage: /usr/bin/python3 stubs/cms/cms.py QUEUE [--password CALL=PASSWORD ...]
"""
import argparse
import ctypes
import os
import random
import select
import socketserver
import threading

SOH, STX, EOT = 1, 2, 4


def challenged_password(challenge, password):
    value = 2166136261
    for ch in (challenge + password).encode("latin-1"):
        value = ((value ^ ch) * 16777619) & 0xFFFFFFFF
    return "%010d" % value


def checksum(lines):
    """The "F> HH" checksum of proposal lines: minus the sum of their characters, CR included."""
    total = sum(sum(line.encode("latin-1")) + 13 for line in lines)
    return (-total) & 0xFF


class Lzh:
    def __init__(self, path):
        self.lib = ctypes.CDLL(path)

    def compress(self, data):
        out = ctypes.create_string_buffer(len(data) + 1000)
        n = self.lib.EncodeArray(bytes(data), out, len(data), len(data) + 1000, -1)
        return out.raw[:n]

    def decompress(self, data):
        out = ctypes.create_string_buffer(1000000)
        n = self.lib.DecodeArray(bytes(data), out, len(data), 1000000, -1)
        if n <= 0:
            raise ValueError("compressed message refused (CRC or length)")
        return out.raw[:n]


def b2_header(message):
    """The header lines of an uncompressed B2 message, as (name, value) pairs."""
    head = message.split(b"\r\n\r\n", 1)[0].decode("latin-1")
    return [tuple(part.strip() for part in line.split(":", 1)) for line in head.split("\r\n") if ":" in line]


class Session(socketserver.BaseRequestHandler):
    def setup(self):
        self.buffer = bytearray()

    def more(self):
        data = self.request.recv(65536)
        if not data:
            raise EOFError
        self.buffer += data

    def send(self, text):
        self.request.sendall(text.encode("latin-1") + b"\r")

    def readline(self):
        """The next non-empty line: CR ends it, LF and NUL are dropped."""
        while True:
            while b"\r" not in self.buffer:
                self.more()
            line, _, rest = self.buffer.partition(b"\r")
            self.buffer = rest
            text = line.replace(b"\n", b"").replace(b"\0", b"").decode("latin-1")
            if text:
                return text

    def readbytes(self, count):
        while len(self.buffer) < count:
            self.more()
        data = bytes(self.buffer[:count])
        del self.buffer[:count]
        return data

    def readuntil_nul(self):
        while b"\0" not in self.buffer:
            self.more()
        data, _, rest = self.buffer.partition(b"\0")
        self.buffer = rest
        return bytes(data).decode("latin-1")

    def read_message(self):
        """One binary message: SOH, header, STX blocks, EOT and a checksum; returns its data."""
        if self.readbytes(1)[0] != SOH:
            raise ValueError("no start of header")
        self.readbytes(1)
        self.readuntil_nul()
        self.readuntil_nul()
        data = bytearray()
        while True:
            kind = self.readbytes(1)[0]
            if kind == STX:
                count = self.readbytes(1)[0] or 256
                data += self.readbytes(count)
            elif kind == EOT:
                if (sum(data) + self.readbytes(1)[0]) & 0xFF:
                    raise ValueError("checksum does not match")
                return bytes(data)
            else:
                raise ValueError("bad block")

    def write_message(self, subject, compressed):
        out = bytearray([SOH, len(subject) + 3]) + subject.encode("latin-1") + b"\0" + b"0\0"
        for start in range(0, len(compressed), 250):
            block = compressed[start:start + 250]
            out += bytes([STX, len(block)]) + block
        out += bytes([EOT, (-sum(compressed)) & 0xFF])
        self.request.sendall(bytes(out))

    def handle(self):
        server = self.server
        try:
            # A probe sends "#" at once; a session client waits for the prompt.
            if select.select([self.request], [], [], 0.5)[0]:
                self.more()
                if self.buffer.startswith(b"#"):
                    self.send("# CMS stand-in")
                    return
            self.session(server)
        except (EOFError, ConnectionError, ValueError) as error:
            print("session ended: %s" % error, flush=True)

    def session(self, server):
        self.send("Callsign :")
        call = self.readline().lstrip(".").strip().upper()
        self.send("Password :")
        self.readline()
        challenge = "%08d" % random.randrange(100000000)
        self.send(";PQ: " + challenge)
        self.send("[CMS-1.0.0-B2FHM$]")
        self.send("CMS>")
        print("%s logged in" % call, flush=True)
        while True:
            # The client's turn: its proposals and messages, or FF, or FQ.
            proposals, client_done = [], False
            while True:
                line = self.readline()
                if line.startswith(";PR:"):
                    password = server.passwords.get(call)
                    if password is not None and line[4:].strip() != challenged_password(challenge, password)[2:10]:
                        self.send("*** Secure login failed - disconnecting")
                        return
                elif line.startswith(("[", ";")):
                    continue
                elif line.startswith("FC"):
                    proposals.append(line)
                elif line.startswith("F>"):
                    if int(line[2:].strip() or "0", 16) != checksum(proposals):
                        self.send("*** Protocol error - proposal checksum does not match")
                        return
                    self.receive(proposals)
                    break
                elif line.startswith("FF"):
                    client_done = True
                    break
                elif line.startswith("FQ"):
                    return
                else:
                    self.send("*** Command not recognized: " + line)
                    return
            # The server's turn: what is queued for the caller, else FF (or FQ when both are done).
            queued = server.queued(call)[:5]
            if queued and self.deliver(queued):
                continue
            self.send("FQ" if client_done else "FF")
            if client_done:
                # The client ends the session on FQ: give it time to close the connection first.
                self.request.settimeout(5)
                try:
                    while self.request.recv(4096):
                        pass
                except OSError:
                    pass
                return

    def receive(self, proposals):
        server = self.server
        answers = "".join("-" if line.split()[2] in server.received else "+" for line in proposals)
        self.send("FS " + answers)
        for answer in answers:
            if answer != "+":
                continue
            message = server.lzh.decompress(self.read_message())
            header = b2_header(message)
            mid = dict(header).get("MID", "")
            server.received.add(mid)
            for name, value in header:
                if name.upper() in ("TO", "CC"):
                    server.enqueue(value, mid, message)
            print("received %s for %s" % (mid, ", ".join(v for n, v in header if n.upper() in ("TO", "CC"))), flush=True)

    def deliver(self, queued):
        """Proposes queued messages; returns whether the client took any (its turn comes next)."""
        lines, compressed = [], []
        for path in queued:
            with open(path, "rb") as f:
                message = f.read()
            data = self.server.lzh.compress(message)
            lines.append("FC EM %s %d %d 0" % (dict(b2_header(message)).get("MID", ""), len(message), len(data)))
            compressed.append((dict(b2_header(message)).get("Subject", ""), data))
        for line in lines:
            self.send(line)
        self.send("F> %02X" % checksum(lines))
        answer = self.readline()
        codes = [c for c in answer[2:].strip().upper() if c in "YN+-=HRL"]
        if not answer.upper().startswith("FS") or len(codes) != len(lines):
            raise ValueError("answer does not match the proposals: " + answer)
        taken = False
        for code, path, (subject, data) in zip(codes, queued, compressed):
            if code in "Y+H":
                self.write_message(subject, data)
                taken = True
            if code in "Y+HN-R":
                os.remove(path)
                print("delivered %s (%s)" % (os.path.basename(path), code), flush=True)
        return taken


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True

    def __init__(self, port, queue, lzh, passwords):
        super().__init__(("127.0.0.1", port), Session)
        self.queue, self.lzh, self.passwords = queue, lzh, passwords
        self.received, self.lock = set(), threading.Lock()

    def folder(self, address):
        address = address.strip()
        if address.upper().endswith("@WINLINK.ORG"):
            address = address[:-len("@winlink.org")]
        return os.path.join(self.queue, address.lower() if "@" in address else address.upper())

    def enqueue(self, address, mid, message):
        with self.lock:
            os.makedirs(self.folder(address), exist_ok=True)
            with open(os.path.join(self.folder(address), mid + ".b2"), "wb") as f:
                f.write(message)

    def queued(self, call):
        folder = self.folder(call)
        with self.lock:
            if not os.path.isdir(folder):
                return []
            return sorted((os.path.join(folder, name) for name in os.listdir(folder) if name.endswith(".b2")), key=os.path.getmtime)


def main():
    parser = argparse.ArgumentParser(description="Stand-in for the message server of the Telnet session.")
    parser.add_argument("queue", help="the queue folder, one folder per addressee")
    parser.add_argument("--password", action="append", default=[], help="CALL=PASSWORD checked against ;PR:")
    parser.add_argument("--lzh", default=os.path.join(os.path.dirname(os.path.abspath(__file__)), "..", "native", "bin", "libnetlzh32.so"))
    args = parser.parse_args()
    os.makedirs(args.queue, exist_ok=True)
    lzh = Lzh(args.lzh)
    passwords = dict(item.split("=", 1) for item in args.password)
    passwords = {call.upper(): password for call, password in passwords.items()}
    servers = [Server(port, args.queue, lzh, passwords) for port in (8772, 8775)]
    for server in servers[1:]:
        threading.Thread(target=server.serve_forever, daemon=True).start()
    print("CMS stand-in on 127.0.0.1:8772 and 8775, queue %s" % args.queue, flush=True)
    servers[0].serve_forever()


if __name__ == "__main__":
    main()
