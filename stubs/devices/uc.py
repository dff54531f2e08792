"""Stand-in for a universal controller (UC) reached over TCP on 127.0.0.1, answering 007's
clsUCTCPModbus: Modbus RTU frames (no MBAP header), read holding registers (3) and write multiple
registers (16), CRC-16/MODBUS. It holds the fixed registers of 009's clsUnivController (firmware
type, version 2.5, has agitation, has humidity, O2 type; by default CO170R/1/1/0) and the registers
of the items of a UC config file, for each MODBUSID there. A register not held answers exception 2.
Usage: uc.py PORT [CONFIG] [FIRMWARE[/AGIT/RH/O2]], FIRMWARE one of S41i, CO170R, CO170S (an S41i's
loops follow the three flags). An item named PV moves half way to its loop's SP at each read."""
import os
import socket
import struct
import sys
import threading
import xml.etree.ElementTree as ET

FIRMWARE = {"S41i": 1.0, "CO170R": 10.0, "CO170S": 20.0}


def fixed(spec="CO170R"):
    """The fixed registers of FIRMWARE[/AGIT/RH/O2]; flags left out are 1, 1, 0."""
    name, *flags = spec.split("/")
    agit, rh, o2 = [float(f) for f in flags] + [1.0, 1.0, 0.0][len(flags):]
    return {21334: FIRMWARE[name], 21330: 2.5, 12650: agit, 10270: rh, 11480: o2}


def crc16(data):
    crc = 0xFFFF
    for b in data:
        crc ^= b
        for _ in range(8):
            crc = (crc >> 1) ^ 0xA001 if crc & 1 else crc >> 1
    return struct.pack("<H", crc)


class Controller:
    def __init__(self, registers):
        self.regs = {}
        self.follow = {}  # PV base register -> SP base register
        for reg, value in registers.items():
            self.regs[reg], self.regs[reg + 1] = struct.unpack(">HH", struct.pack(">f", value))

    def add_loop(self, loop):
        items = {i.get("NAME"): i for i in loop.iter("OPCItem")}
        for item in items.values():
            base = int(item.get("BASEREG"))
            for r in range(base, base + int(item.get("NUMREGS", "1"))):
                self.regs.setdefault(r, 0)
        if "PV" in items and "SP" in items and items["PV"].get("DATATYPE", "").upper() == "FLOAT":
            self.follow[int(items["PV"].get("BASEREG"))] = int(items["SP"].get("BASEREG"))

    def float_at(self, reg):
        return struct.unpack(">f", struct.pack(">HH", self.regs[reg], self.regs[reg + 1]))[0]

    def read(self, base, count):
        for pv, sp in self.follow.items():
            if pv in range(base, base + count):
                value = self.float_at(pv) + (self.float_at(sp) - self.float_at(pv)) / 2
                self.regs[pv], self.regs[pv + 1] = struct.unpack(">HH", struct.pack(">f", value))
        return b"".join(struct.pack(">H", self.regs[r]) for r in range(base, base + count))

    def answer(self, frame):
        fn = frame[1]
        base, count = struct.unpack(">HH", frame[2:6])
        if any(r not in self.regs for r in range(base, base + count)):
            return bytes([fn | 0x80, 2])
        if fn == 3:
            return bytes([3, count * 2]) + self.read(base, count)
        for i, r in enumerate(range(base, base + count)):
            self.regs[r] = struct.unpack(">H", frame[7 + 2 * i:9 + 2 * i])[0]
        return frame[1:6]


def load(config, registers):
    controllers, unit = {}, None
    root = ET.parse(config).getroot() if config else ET.Element("DEVICE_CONFIG")
    for element in root.iter():
        if element.tag == "DEVITEM":
            unit = controllers.setdefault(int(element.get("MODBUSID", "1")), Controller(registers))
        elif element.tag == "OPCLoop":
            (unit or controllers.setdefault(1, Controller(registers))).add_loop(element)
    return controllers or {1: Controller(registers)}


def length(frame):
    """Length of the request that frame starts with, 0 while it is not all there."""
    if len(frame) < 7:
        return 0
    need = 8 if frame[1] == 3 else 9 + frame[6]
    return need if len(frame) >= need else 0


def serve_client(conn, controllers, lock):
    frame = b""
    with conn:
        while True:
            data = conn.recv(512)
            if not data:
                return
            frame += data
            while length(frame):
                n = length(frame)
                request, frame = frame[:n], frame[n:]
                unit = controllers.get(request[0])
                if unit is None or request[1] not in (3, 16) or crc16(request[:-2]) != request[-2:]:
                    continue
                with lock:
                    reply = bytes([request[0]]) + unit.answer(request)
                conn.sendall(reply + crc16(reply))


def main():
    config = [a for a in sys.argv[2:] if a.split("/")[0] not in FIRMWARE]
    firmware = [a for a in sys.argv[2:] if a.split("/")[0] in FIRMWARE]
    controllers, lock = load(config[0] if config else None, fixed(*firmware)), threading.Lock()
    server = socket.socket()
    server.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    server.bind(("127.0.0.1", int(sys.argv[1])))
    server.listen()
    if os.environ.get("STUB_READY"):
        open(os.environ["STUB_READY"], "w").close()
    while True:
        conn, _ = server.accept()
        threading.Thread(target=serve_client, args=(conn, controllers, lock), daemon=True).start()


if __name__ == "__main__":
    main()
