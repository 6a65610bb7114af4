#!/usr/bin/env python3
"""Stand-in for smart servos on a serial line (a device this machine does not have).

Opens a pty pair in raw mode, links the slave at the path given first (e.g. /dev/ttyUSB9) and
serves the servo IDs given after it until stopped. Lines end with CR both ways. A request is
'#<id>[space]<code>[value]'; a reply is '*<id><code><value>'. IDs 254 and 255 reach the first
servo only; an unknown ID or code gets no reply. Input that does not start with '#' is echoed
back unchanged, standing in for a MODBUS RTU peer.

    python3 servo_sim.py /dev/ttyUSB9 1 2
"""
import os
import pty
import re
import signal
import sys
import tty

REQUEST = re.compile(r"#(\d+) ?([A-Z]+)(-?\d*)$")


def new_servo(servo_id):
    return {"QID": servo_id, "QMS": "SIM-SERVO", "QF": 368, "QD": 0, "QWD": 0, "QWR": 0,
            "QV": 12000, "QC": 150, "QT": 31, "Q": 6}


def answer(servos, line):
    """Returns the reply to one request line, or None."""
    match = REQUEST.match(line)
    if not match:
        return None
    servo_id, code, value = int(match.group(1)), match.group(2), match.group(3)
    if servo_id in (254, 255):
        servo_id = next(iter(servos))
    state = servos.get(servo_id)
    if state is None:
        return None
    if code == "D" and value:
        state["QD"] = int(value)
        return None
    if code in state and not value:
        return "*%d%s%s\r" % (servo_id, code, state[code])
    return None


def serve(link, servo_ids):
    servos = {servo_id: new_servo(servo_id) for servo_id in servo_ids}
    master, slave = pty.openpty()
    tty.setraw(slave)
    if os.path.lexists(link):
        os.remove(link)
    os.symlink(os.ttyname(slave), link)
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    pending = b""
    try:
        while True:
            data = os.read(master, 4096)
            if not pending and not data.startswith(b"#"):
                os.write(master, data)
                continue
            pending += data
            while b"\r" in pending:
                line, pending = pending.split(b"\r", 1)
                reply = answer(servos, line.decode("ascii", "replace"))
                if reply:
                    os.write(master, reply.encode("ascii"))
    finally:
        os.remove(link)


if __name__ == "__main__":
    if len(sys.argv) < 3:
        sys.exit("usage: servo_sim.py LINK_PATH ID [ID ...]")
    serve(sys.argv[1], [int(arg) for arg in sys.argv[2:]])
