"""Shared part of the serial device stand-ins: opens the stand-in's end of a socat pty pair raw,
marks it ready, and hands each received byte to the device, writing back what it answers."""
import os
import sys
import termios
import tty


def serve(path, device):
    fd = os.open(path, os.O_RDWR | os.O_NOCTTY)
    tty.setraw(fd, termios.TCSANOW)
    ready = os.environ.get("STUB_READY")
    if ready:
        open(ready, "w").close()
    while True:
        data = os.read(fd, 256)
        for b in data:
            answer = device.receive(b)
            if answer:
                os.write(fd, answer)


class LineDevice:
    """A device that answers whole commands ending in CR."""

    def __init__(self):
        self.line = b""

    def receive(self, b):
        if b != 13:
            self.line += bytes([b])
            return b""
        line, self.line = self.line.decode("ascii", "replace"), b""
        return self.command(line).encode("ascii", "replace")


def number(text):
    """The value of a number as a device reads it, None when it is none."""
    try:
        return float(text)
    except ValueError:
        return None


def main(device):
    serve(sys.argv[1], device)
