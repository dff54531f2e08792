"""Stand-in for a CO2 incubator on a serial line, answering 006's clsZalraNoDev: "V" gives the
firmware line, "S" the status report (Temperature, CO2, O2 with actual and setpoint, RH actual),
"PT", "PC", "PO" with a value set the temperature, CO2 and O2 setpoints and answer OK.
Usage: incubator.py PTY. Actual values move half way to their setpoints with each report."""
import sys

from serialdev import LineDevice, number, serve


class Incubator(LineDevice):
    def __init__(self):
        super().__init__()
        # name, unit, actual, setpoint, set command
        self.loops = [["Temperature", "C", 25.0, 37.0, "PT"], ["CO2", "%", 0.0, 5.0, "PC"],
                      ["O2", "%", 20.9, 20.9, "PO"]]
        self.rh = 85.0

    def command(self, line):
        line = line.strip()
        if line == "V":
            return "CO170R V2.05\r\n"
        if line == "S":
            report = "\r\n"
            for loop in self.loops:
                loop[2] += (loop[3] - loop[2]) / 2
                report += "%s: Actual %.1f%s Setpoint %.1f%s\r\n" % (loop[0], loop[2], loop[1], loop[3], loop[1])
            return report + "RH: Actual %.1f%%\r\n" % self.rh
        for loop in self.loops:
            if line.startswith(loop[4]):
                value = number(line[2:])
                if value is None:
                    return "\r\nERROR\r\n"
                loop[3] = value
                return "\r\nOK\r\n"
        return "\r\n?\r\n"


if __name__ == "__main__":
    serve(sys.argv[1], Incubator())
