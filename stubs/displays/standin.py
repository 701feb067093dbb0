#!/usr/bin/env python3
"""Stand-in LED displays for the default plug-ins (not a display: it answers their protocol).

  standin.py serial --link PATH --root DIR --display BANK,CHANNEL,ADDRESS[,HUB] ...
      Bank boards, hub and displays on a serial line: socat makes a pty pair, the plug-ins open
      PATH, the stand-in the other end. Files move by ZModem with lrzsz (rz/sz).
  standin.py ssh --root DIR --display PORT,ROTARY ...
      Ethernet displays on 127.0.0.1:PORT: SSH (asyncssh) with login test/test, SFTP in the
      display's folder, the frame protocol on the TCP tunnel the client opens to the same
      endpoint. The host key goes to DIR/Keys/display.pub; every stand-in on the machine serves
      the same key (kept in the temp folder), since the plug-ins read Keys once per process.

Each display keeps its files in DIR/<address or port>. "ready" is printed once serving; the
stand-in ends when its standard input closes.
"""
import argparse, asyncio, datetime, os, shlex, shutil, signal, subprocess, sys, tempfile, threading, time, zipfile

DATE_FORMAT = "%m/%d/%Y %I:%M:%S %p"
ACK = 0x12
DONE, BUSY, FAILED = "done", "busy", "failed"


class Display:
    """One display: its settings, its commands, and a folder standing for its disk."""

    def __init__(self, root, address, rotary=None):
        self.root, self.address, self.rotary = root, address, rotary or address
        os.makedirs(root, exist_ok=True)
        self.executable = "/display/player.exe"
        self.config = "/display/current1/start.clt"
        self.result = (DONE, b"")

    def path(self, name):
        name = name.replace("\\", "/").replace("*.*", "").strip("/")
        return os.path.join(self.root, name)

    def execute(self, command, text):
        """Runs a command; long ones answer busy first and give their result on RequestStatus."""
        try:
            handler = COMMANDS.get(command)
            if handler is None:
                return FAILED, b"unknown command"
            if handler == "status":
                status, result = self.result
                self.result = (DONE, result)
                return DONE, result
            status, result = handler(self, text)
            self.result = (status, result)
            return (BUSY, b"") if command in (0x15, 0x16, 0x17) else (status, result)
        except Exception as ex:
            return FAILED, str(ex).encode("ascii", "replace")

    def params(self, text):
        return DONE, ("%s;%s" % (self.executable, self.config)).encode()

    def run_program(self, text):
        args = shlex.split(text)
        with open(os.path.join(self.root, "programs.log"), "a") as log:
            log.write(text + "\n")
        for arg in args[1:]:
            if arg.startswith("-f"):
                self.config = arg[2:]
        return DONE, b""

    def ip_info(self, text):
        return DONE, ("%d;00-11-22-33-44-%02x;127.0.0.1" % (self.rotary, self.rotary)).encode()

    def find_files(self, text):
        source, result, *folders = text.split(";")
        wanted = {}
        with open(self.path(source)) as f:
            for line in f.read().splitlines():
                if line.strip():
                    name, date, size = line.split(";")
                    wanted.setdefault(os.path.basename(name.replace("\\", "/")), (int(size), set()))[1].add(date)
        found = {}
        for folder in folders:
            folder = folder.replace("\\", "/").replace("*.*", "").strip("/")
            directory = self.path(folder)
            for name in sorted(os.listdir(directory)) if os.path.isdir(directory) else []:
                full = os.path.join(directory, name)
                date = datetime.datetime.fromtimestamp(os.path.getmtime(full)).strftime(DATE_FORMAT)
                if name in wanted and name not in found and wanted[name][0] == os.path.getsize(full) and date in wanted[name][1]:
                    found[name] = "%s;%s;%d;%s/%s" % (name, date, os.path.getsize(full), folder, name)
        with open(self.path(result), "w") as f:
            f.write("".join(line + "\r\n" for line in found.values()))
        return DONE, str(len(found)).encode()

    def copy_files(self, text):
        listing, destination = text.split(";")
        os.makedirs(self.path(destination), exist_ok=True)
        with open(self.path(listing)) as f:
            for line in f.read().splitlines():
                if line.strip():
                    shutil.copy2(self.path(line.split(";")[3]), self.path(destination))
        return DONE, b""

    def unzip(self, text):
        name, destination, restore = text.split(";")
        target = self.path(destination)
        with zipfile.ZipFile(self.path(name)) as z:
            for entry in z.infolist():
                if entry.is_dir():
                    continue
                out = os.path.join(target, entry.filename if restore == "T" else os.path.basename(entry.filename))
                os.makedirs(os.path.dirname(out), exist_ok=True)
                with open(out, "wb") as f:
                    f.write(z.read(entry))
                stamp = time.mktime(entry.date_time + (0, 0, -1))
                os.utime(out, (stamp, stamp))
        return DONE, b""

    def delete_directory(self, text):
        shutil.rmtree(self.path(text), ignore_errors=True)
        return DONE, b""

    def move_directory(self, text):
        source, destination = (self.path(p) for p in text.split(";"))
        if os.path.isdir(source):
            shutil.rmtree(destination, ignore_errors=True)
            os.rename(source, destination)
        return DONE, b""

    def plain(self, text):
        return DONE, b""


COMMANDS = {0x02: Display.plain, 0x03: Display.plain, 0x04: Display.params, 0x05: Display.run_program,
            0x0A: Display.ip_info, 0x11: "status", 0x15: Display.find_files, 0x16: Display.copy_files,
            0x17: Display.unzip, 0x18: Display.delete_directory, 0x19: Display.move_directory,
            0x1A: Display.plain, 0x1B: Display.plain}


def watch_stdin(stop):
    """Ends the stand-in when the process that started it closes our standard input."""
    def run():
        while sys.stdin.buffer.read(1):
            pass
        stop()
    threading.Thread(target=run, daemon=True).start()


# ---------------------------------------------------------------- serial line

class SerialLine:
    """Hub, bank boards and displays sharing one line; the open mux channels pick the displays
    that hear display frames."""

    def __init__(self, root, displays):
        self.displays = {}
        self.hub_channels = {d[3] for d in displays if len(d) > 3}
        self.banks = {d[0] for d in displays if d[0]}
        for entry in displays:
            bank, channel, address = entry[:3]
            hub = entry[3] if len(entry) > 3 else None
            folder = os.path.join(root, "%s%d-%d-%d" % ("h%d-" % hub if hub else "", bank, channel, address))
            self.displays[(hub, bank, channel, address)] = Display(folder, address)
        self.hub = None     # open hub channel
        self.routes = {}    # bank -> open channel

    def bank_reply(self, frame):
        command, value = frame[1], frame[3]
        bank, channel = (value >> 3) + 1, (value & 7) + 1
        if bank == 0x11:
            if not self.hub_channels:
                return None
            if command == 0x10:
                self.hub = channel
            elif command == 0x00:
                self.hub = None
        else:
            reachable = (self.hub in self.hub_channels and bank == 1) if self.hub_channels else bank in self.banks
            if not reachable:
                return None
            if command == 0x00:
                self.routes.pop(bank, None)
            elif command in (0x10, 0x30):
                self.routes[bank] = 9 if command == 0x30 else channel
        reply = bytearray([0x91, command + 1, 0x05, value, 0])
        reply[4] = sum(reply[:4]) & 0xFF
        return bytes(reply)

    def listeners(self):
        if self.hub_channels:
            return [d for (h, b, c, a), d in self.displays.items() if h == self.hub and self.routes.get(b) == c]
        if self.routes:
            return [d for (h, b, c, a), d in self.displays.items() if self.routes.get(b) == c]
        return [d for (h, b, c, a), d in self.displays.items() if b == 0]

    @staticmethod
    def display_reply(sequence, command, status, text):
        data = bytes([sequence, ACK, command, {DONE: 0, BUSY: 1, FAILED: 4}[status]]) + text
        frame = bytearray([0x91, 0x00, len(data) + 1]) + data
        return bytes(frame + bytes([-sum(frame) & 0xFF]))


def serve_serial(args):
    line = SerialLine(args.root, [tuple(int(v) for v in d.split(",")) for d in args.display])
    socat = subprocess.Popen(["socat", "pty,raw,echo=0,link=" + args.link, "pty,raw,echo=0,link=" + args.link + ".display"])
    stop = lambda: (socat.terminate(), socat.wait(), os._exit(0))
    watch_stdin(stop)
    signal.signal(signal.SIGTERM, lambda *a: stop())
    while not (os.path.exists(args.link) and os.path.exists(args.link + ".display")):
        time.sleep(0.05)
    fd = os.open(args.link + ".display", os.O_RDWR | os.O_NOCTTY)
    print("ready", flush=True)
    buffer = bytearray()
    while True:
        buffer += os.read(fd, 4096)
        while True:
            start = buffer.find(0x91)
            if start < 0:
                buffer.clear()
                break
            del buffer[:start]
            if len(buffer) < 5:
                break
            if buffer[1] in (0x00, 0x10, 0x20, 0x30) and buffer[2] == 5 and sum(buffer[:4]) & 0xFF == buffer[4]:
                frame = bytes(buffer[:5])
                del buffer[:5]
                reply = line.bank_reply(frame)
                if reply:
                    os.write(fd, reply)
                continue
            size = buffer[2] + 3
            if len(buffer) < size:
                break
            frame = bytes(buffer[:size])
            if sum(frame) & 0xFF != 0 or size < 6:
                del buffer[:1]
                continue
            del buffer[:size]
            address, sequence, command, text = frame[1], frame[3], frame[4], frame[5:-1].decode("latin-1")
            for display in line.listeners():
                if display.address != address:
                    continue
                status, result = display.execute(command, text)
                os.write(fd, SerialLine.display_reply(sequence, command, status, result))
                if command in (0x02, 0x03) and status == DONE:
                    zmodem(fd, display, command, text)
                    buffer.clear()


def zmodem(fd, display, command, name):
    """Sends or receives a file with lrzsz on the display's end of the line."""
    if command == 0x02:
        with tempfile.TemporaryDirectory() as incoming:
            subprocess.run(["rz", "-b", "-y"], stdin=fd, stdout=fd, stderr=subprocess.DEVNULL, cwd=incoming, timeout=120)
            for received in os.listdir(incoming):
                target = display.path(name)
                os.makedirs(os.path.dirname(target), exist_ok=True)
                shutil.move(os.path.join(incoming, received), target)
    else:
        subprocess.run(["sz", "-b", display.path(name)], stdin=fd, stdout=fd, stderr=subprocess.DEVNULL, timeout=120)


# ---------------------------------------------------------------- SSH displays

def ssh_reply(sequence, command, status, text):
    data = bytes([ACK, command, {DONE: 50, BUSY: 51, FAILED: 52}[status]]) + text
    length = len(data) + 2
    head = bytes([0xDE, 0xAD, 0xBE, 0xEF, length & 0xFF, length >> 8, sequence])
    return head + data + bytes([-sum(head + data) & 0xFF])


def serve_ssh(args):
    import warnings
    warnings.filterwarnings("ignore")
    import asyncssh

    class FrameSession(asyncssh.SSHTCPSession):
        def __init__(self, display):
            self.display, self.buffer = display, bytearray()

        def connection_made(self, chan):
            self.chan = chan

        def data_received(self, data, datatype):
            self.buffer += data
            while True:
                start = self.buffer.find(b"\xDE\xAD\xBE\xEF")
                if start < 0 or len(self.buffer) < start + 6:
                    return
                del self.buffer[:start]
                size = self.buffer[4] + (self.buffer[5] << 8) + 6
                if len(self.buffer) < size:
                    return
                frame = bytes(self.buffer[:size])
                del self.buffer[:size]
                if sum(frame[:-1]) & 0xFF != frame[-1]:
                    continue
                sequence, command, text = frame[6], frame[7], frame[8:-1].decode("latin-1")
                status, result = self.display.execute(command, text)
                self.chan.write(ssh_reply(sequence, command, status, result))

    def server_for(display, port):
        class Server(asyncssh.SSHServer):
            def begin_auth(self, username):
                return True

            def password_auth_supported(self):
                return True

            def validate_password(self, username, password):
                return username == "test" and password == "test"

            def connection_requested(self, dest_host, dest_port, orig_host, orig_port):
                if dest_port != port:
                    return False
                return FrameSession(display)
        return Server

    async def main():
        shared = os.path.join(tempfile.gettempdir(), "wellavan-standin-host-key")
        if not os.path.exists(shared):
            fresh = "%s.%d" % (shared, os.getpid())
            asyncssh.generate_private_key("ssh-ed25519").write_private_key(fresh)
            try:
                os.link(fresh, shared)    # the first writer wins
            except FileExistsError:
                pass
            os.remove(fresh)
        key = asyncssh.read_private_key(shared)
        os.makedirs(os.path.join(args.root, "Keys"), exist_ok=True)
        key.write_public_key(os.path.join(args.root, "Keys", "display.pub"), "openssh")
        for entry in args.display:
            port, rotary = (int(v) for v in entry.split(","))
            display = Display(os.path.join(args.root, str(port)), rotary, rotary)
            await asyncssh.create_server(server_for(display, port), "127.0.0.1", port, server_host_keys=[key],
                                         sftp_factory=lambda chan, root=display.root: asyncssh.SFTPServer(chan, chroot=root))
        print("ready", flush=True)
        await asyncio.Event().wait()

    watch_stdin(lambda: os._exit(0))
    asyncio.run(main())


if __name__ == "__main__":
    parser = argparse.ArgumentParser(description=__doc__, formatter_class=argparse.RawDescriptionHelpFormatter)
    parser.add_argument("kind", choices=["serial", "ssh"])
    parser.add_argument("--link", help="serial: the port path the plug-ins open")
    parser.add_argument("--root", required=True)
    parser.add_argument("--display", action="append", required=True)
    arguments = parser.parse_args()
    (serve_serial if arguments.kind == "serial" else serve_ssh)(arguments)
