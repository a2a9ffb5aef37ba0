#!/usr/bin/env python3
"""Device stand-in for TlogmIO: a TlogM logger on RS232, or a GSM modem in front of one.

A plain stand-in, not the device: it makes a pseudo-terminal, links it as PORT (e.g. COM3, the
name TlogmIO opens in the working folder), keeps the slave open so the line outlives each client's
Close, and answers like a Hayes device: the command echoed, CR LF, reply lines, then OK or ERROR.

  tlogm_device.py PORT [--modem] [--pin] [--delay MS] [--number N] [--sms ORIGINATOR:TEXT ...]

--modem answers as a GSM modem (GSM and SMS connections); --pin starts its SIM waiting for the
PIN; --delay is how long a call takes to connect and a reply SMS to arrive (longer than the SMS
read wait); --number is the logger's number, the sender of its reply SMS; --sms puts messages
in the modem's store at start.
"""
import argparse, datetime, os, pty, re, select, signal, sys, time, tty


class Logger:
    """The logger's command set: a bare AT answers OK, AT+NAME=value stores, AT+NAME=i,value
    stores entry i, AT+NAME=? or AT+NAME reads back, ...=! clears; AT+DT keeps a clock, AT+VER a
    version."""

    def __init__(self):
        self.store = {"ID": "TLOGM0001"}
        self.clock = datetime.timedelta()

    def run(self, cmd):
        """Returns the reply lines, or None for ERROR."""
        if cmd == "AT":
            return []
        m = re.fullmatch(r"AT\+([A-Z]+)(?:=(.*))?", cmd)
        if not m:
            return None
        name, arg = m.groups()
        if name == "VER" and arg is None:
            return ["TLog-M 2.1"]
        if name == "DT":
            return self.date_time(arg)
        value = self.store.get(name, "")
        if arg in (None, "?"):
            if isinstance(value, dict):
                return ["%s,%s" % item for item in sorted(value.items())]
            return [value] if value else []
        if arg == "!":
            self.store.pop(name, None)
            return []
        entry = re.fullmatch(r"(\d+),(.*)", arg)
        if not entry:
            self.store[name] = arg
            return []
        index, item = int(entry.group(1)), entry.group(2)
        entries = value if isinstance(value, dict) else {}
        if item == "?":
            return ["%d,%s" % (index, entries[index])] if index in entries else None
        if item == "!":
            entries.pop(index, None)
        else:
            entries[index] = item
        self.store[name] = entries
        return []

    def date_time(self, arg):
        if arg in (None, "?"):
            return [(datetime.datetime.now() + self.clock).strftime("%H:%M:%S,%y/%m/%d")]
        m = re.fullmatch(r"(\d+):(\d+):(\d+),(\d+)/(\d+)/(\d+)", arg)
        if not m:
            return None
        h, mi, s, y, mo, d = map(int, m.groups())
        try:
            self.clock = datetime.datetime(2000 + y, mo, d, h, mi, s) - datetime.datetime.now()
        except ValueError:
            return None
        return []


class Device:
    def __init__(self, fd, args):
        self.fd, self.args = fd, args
        self.logger = Logger()
        self.buffer = ""
        self.data_mode = not args.modem  # the logger itself answers on RS232 and during a call
        self.typing_sms = False  # while the text of AT+CMGS is typed
        self.sim_pin, self.text_format = args.pin, False
        self.messages = {}  # index -> [status, originator, timestamp, body]
        self.timers = []  # (when, function)
        for sms in args.sms:
            originator, body = sms.split(":", 1)
            self.store_sms(originator, body)

    def send(self, text):
        os.write(self.fd, text.encode("latin-1"))

    def reply(self, lines):
        if lines is False:  # the answer comes later, or a prompt was sent
            return
        if lines is None:
            self.send("\r\nERROR\r\n")
        else:
            self.send(("\r\n%s\r\n" % "\r\n".join(lines) if lines else "") + "\r\nOK\r\n")

    def later(self, function):
        self.timers.append((time.time() + self.args.delay / 1000.0, function))

    def received(self, text):
        self.send(text)  # echo
        self.buffer += text
        if self.typing_sms:
            if "\x1a" not in self.buffer:
                return
            body, self.buffer = self.buffer.split("\x1a", 1)
            self.typing_sms = False
            self.send("\r\n+CMGS: %d\r\n\r\nOK\r\n" % (len(self.messages) + 1))
            self.later(lambda: self.logger_sms(body))
        if self.args.modem and self.data_mode and "+++" in self.buffer:
            self.buffer, self.data_mode = "", False
            self.send("\r\nOK\r\n")
        while "\r" in self.buffer and not self.typing_sms:
            cmd, self.buffer = self.buffer.split("\r", 1)
            cmd = cmd.replace("\n", "").replace("\x1b", "").strip()
            if cmd:
                self.reply(self.logger.run(cmd) if self.data_mode else self.modem(cmd))

    def logger_sms(self, text):
        """The logger runs the text of an SMS and answers by SMS: ACK on success, NAK on failure."""
        lines = []
        for cmd in text.replace("\n", "\r").split("\r"):
            if cmd.strip():
                result = self.logger.run(cmd.strip())
                lines += ["NAK"] if result is None else result + ["ACK"]
        index = self.store_sms(self.args.number, "\r\n".join(lines))
        self.send('\r\n+CMTI: "SM",%d\r\n' % index)

    def store_sms(self, originator, body):
        index = max(self.messages, default=0) + 1
        stamp = datetime.datetime.now().strftime("%y/%m/%d,%H:%M:%S+04")
        self.messages[index] = ["REC UNREAD", originator, stamp, body]
        return index

    def modem(self, cmd):
        """A GSM modem's commands; returns the reply lines, None for ERROR, False for no reply now."""
        if cmd == "AT+CPIN?":
            return ["+CPIN: SIM PIN" if self.sim_pin else "+CPIN: READY"]
        if self.sim_pin and cmd != "AT":
            return None
        answers = {"AT+CREG?": "+CREG: 0,1", "AT+COPS?": '+COPS: 0,0,"I TIM"', "AT+CSQ": "+CSQ: 18,99",
                   "AT+CMGF?": "+CMGF: %d" % self.text_format}
        if cmd in answers:
            return [answers[cmd]]
        if cmd == "AT+CMGF=1":
            self.text_format = True
        if cmd in ("AT", "AT&W", "AT+CNMI=1,1", "AT+CMGF=1", "ATH", "AT&D2") or cmd.startswith("AT+CBST="):
            return []
        m = re.fullmatch(r'AT\+CMGS="(.+)"', cmd)
        if m:
            self.typing_sms = True
            self.send("\r\n> ")
            return False
        m = re.fullmatch(r"AT\+CMG([RD])=(\d+)", cmd)
        if m:
            message = self.messages.get(int(m.group(2)))
            if message is None:
                return None
            if m.group(1) == "D":
                del self.messages[int(m.group(2))]
                return []
            message[0] = "REC READ"
            return ['+CMGR: "%s","%s",,"%s"' % tuple(message[:3]), message[3]]
        if cmd == 'AT+CMGL="ALL"':
            lines = []
            for index, (status, originator, stamp, body) in sorted(self.messages.items()):
                lines += ['+CMGL: %d,"%s","%s",,"%s"' % (index, status, originator, stamp), body]
            return lines
        m = re.fullmatch(r"ATD(\d+)", cmd)
        if m:
            self.later(self.connect)
            return False
        return None

    def connect(self):
        self.data_mode = True
        self.send("\r\nCONNECT 9600\r\n")


def main():
    parser = argparse.ArgumentParser()
    parser.add_argument("port")
    parser.add_argument("--modem", action="store_true")
    parser.add_argument("--pin", action="store_true")
    parser.add_argument("--delay", type=int, default=1500)
    parser.add_argument("--number", default="+39333000111")
    parser.add_argument("--sms", action="append", default=[])
    args = parser.parse_args()

    master, slave = pty.openpty()
    tty.setraw(slave)
    if os.path.lexists(args.port):
        os.remove(args.port)
    os.symlink(os.ttyname(slave), args.port)
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    device = Device(master, args)
    print("ready", flush=True)
    try:
        while True:
            readable, _, _ = select.select([master], [], [], 0.05)
            if readable:
                device.received(os.read(master, 4096).decode("latin-1"))
            now = time.time()
            for timer in [t for t in device.timers if t[0] <= now]:
                device.timers.remove(timer)
                timer[1]()
    finally:
        os.remove(args.port)


if __name__ == "__main__":
    main()
