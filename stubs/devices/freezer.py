"""Stand-in for ultra-low freezers sharing one serial line, answering the command set of
SybetraComm.U360 (002_SybetraComm/src/U360.vb, README "Stand-ins").
Usage: freezer.py PTY [UNITS]; UNITS is a comma list of address/model[/echo], such as
1/U360,2/A1880/echo,0/U360 (address 0: an unconfigured unit; echo: it echoes every byte of a frame
sent to it). Each unit answers from its own state: a value written is the value read, and the
temperature moves towards the setpoint."""
import sys
import time

from serialdev import number, serve

DEFAULT_UNITS = "1/U360,2/A1880/echo,0/U360"


def text(value):
    return "%g" % round(value, 1)


class Unit:
    def __init__(self, spec, index):
        parts = spec.split("/")
        self.address = int(parts[0])
        self.model = parts[1] if len(parts) > 1 else "U360"
        self.echo = "echo" in parts[2:]
        self.serial = "%s-%04d" % (self.model, index + 1)
        self.items = {"SP": -80.0, "AH": -70.0, "AL": -90.0, "MD": 0.0}
        self.temp = -20.0
        self.time = time.time()

    def temperature(self):
        # Closes a tenth of the gap to the setpoint each second.
        now = time.time()
        gap = self.items["SP"] - self.temp
        self.temp += gap * min(1.0, (now - self.time) / 10.0)
        self.time = now
        return self.temp

    def command(self, line):
        cmd, value = line[:2], line[2:]
        a1880 = self.model == "A1880"
        if cmd == "ID" and not value:
            return self.model
        if cmd == "VR" and not value:
            return "V1.20"
        if cmd == "SN" and not value:
            return self.serial
        if cmd in ("PV", "P2", "P3") and not value:
            return text(self.temperature() + {"PV": 0.0, "P2": 1.5, "P3": 3.0}[cmd])
        if cmd == "FL" and not value:
            t = self.temperature()
            return "1" if t > self.items["AH"] else "2" if t < self.items["AL"] else "0"
        if cmd == "AT" and not value and a1880:
            return "22.5"
        if cmd == "DS" and not value and a1880:
            return "0"
        if cmd in self.items:
            if value:
                n = number(value)
                if n is None or (cmd == "MD" and n not in (0, 1)):
                    return "?"
                self.items[cmd] = n
            return text(self.items[cmd])
        if cmd == "AD":
            n = number(value)
            if n is None or n != int(n) or not 1 <= n <= 127:
                return "?"
            self.address = int(n)
            return str(self.address)
        return "?"


class Line:
    """The units on one line; a byte with the high bit set starts a frame for its address."""

    def __init__(self, specs):
        self.units = [Unit(s, i) for i, s in enumerate(specs.split(","))]
        self.unit = None
        self.frame = b""

    def receive(self, b):
        if b & 0x80:
            self.unit = next((u for u in self.units if u.address == b & 0x7F), None)
            self.frame = b""
        elif self.unit is not None:
            self.frame += bytes([b])
        if self.unit is None:
            return b""
        answer = bytes([b]) if self.unit.echo else b""
        if b == 13:
            unit, self.unit = self.unit, None
            reply = unit.command(self.frame[:-1].decode("ascii", "replace"))
            answer += reply.encode("ascii") + b"\r"
        return answer


if __name__ == "__main__":
    serve(sys.argv[1], Line(sys.argv[2] if len(sys.argv) > 2 else DEFAULT_UNITS))
