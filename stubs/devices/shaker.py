"""Stand-in for a shaker on a serial line, answering 013's clsExcellaDev: "?F" gives the option
flags (64 set: no grow lamp, 128 set: no UV lamp), "RV" the readings and "RS" the setpoints (speed,
temperature, RH, CO2, grow lamp, UV lamp, TAB separated), "CS", "CT", "CH", "CC", "CL", "CU" with a
value set one setpoint and are echoed back exactly.
Usage: shaker.py PTY [FLAGS]. Readings move half way to their setpoints with each "RV"."""
import sys

from serialdev import LineDevice, number, serve

SETS = ["CS", "CT", "CH", "CC", "CL", "CU"]


class Shaker(LineDevice):
    def __init__(self, flags):
        super().__init__()
        self.flags = flags
        self.values = [0.0, 25.0, 50.0, 0.0, 0.0, 0.0]
        self.setpoints = [150.0, 30.0, 50.0, 0.0, 0.0, 0.0]

    def command(self, line):
        if line == "?F":
            return "?F %d\r" % self.flags
        if line == "RV":
            self.values = [v + (s - v) / 2 for v, s in zip(self.values, self.setpoints)]
            return "RV " + "\t".join("%.1f" % v for v in self.values) + "\r"
        if line == "RS":
            return "RS " + "\t".join("%.1f" % v for v in self.setpoints) + "\r"
        if line[:2] in SETS and number(line[2:]) is not None:
            self.setpoints[SETS.index(line[:2])] = number(line[2:])
            return line + "\r"
        return "?\r"


if __name__ == "__main__":
    serve(sys.argv[1], Shaker(int(sys.argv[2]) if len(sys.argv) > 2 else 0))
