#!/usr/bin/env python3
"""SQL Server stand-in: a small TDS 7.4 server on 127.0.0.1 that runs each batch on SQLite.

Usage: server.py PORT DATADIR [DB=SCRIPT.sql ...]
One SQLite file per database (the login's Initial Catalog) lives in DATADIR; a script given as
DB=FILE runs when that database's file is first made. Any login is accepted. Batches are split on
';' and rewritten from the T-SQL forms the project uses (SELECT TOP n, DELETE without FROM, LEN(),
dd/MM/yyyy [HH:mm[:ss]] and yyyy-MM-ddTHH:mm:ss date literals) to SQLite. Result columns carry the
value's type: INT, DECIMAL, DATETIME, NVARCHAR(MAX) and NULL. Failures go back as TDS errors.
"""
import datetime, decimal, os, re, socketserver, sqlite3, struct, sys, threading

PACKET = 4096
LOCK = threading.Lock()
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])
sqlite3.register_converter("DECIMAL", lambda b: decimal.Decimal(b.decode()))


def parse_datetime(b):
    text = b.decode()
    for fmt in ("%Y-%m-%d %H:%M:%S", "%Y-%m-%d %H:%M:%S.%f", "%Y-%m-%d"):
        try:
            return datetime.datetime.strptime(text, fmt)
        except ValueError:
            pass
    return text


sqlite3.register_converter("DATETIME", parse_datetime)

LITERAL = re.compile(r"('(?:[^']|'')*')")
DATE = re.compile(r"^'(\d{1,2})/(\d{1,2})/(\d{4})(?: (\d{1,2}):(\d{2})(?::(\d{2}))?)?'$")
ISO_DATE = re.compile(r"^'(\d{4}-\d{2}-\d{2})T(\d{2}:\d{2}:\d{2})'$")
TOP = re.compile(r"\bSELECT\s+TOP\s+(\d+)\s+", re.I)


def split_statements(sql):
    """Splits a batch on ';' outside string literals."""
    parts, current = [], ""
    for i, piece in enumerate(LITERAL.split(sql)):
        if i % 2:
            current += piece
            continue
        chunks = piece.split(";")
        current += chunks[0]
        for chunk in chunks[1:]:
            parts.append(current)
            current = chunk
    parts.append(current)
    return [p.strip() for p in parts if p.strip()]


def rewrite(stmt):
    """Turns the T-SQL forms the project uses into SQLite."""
    out, limit = [], None
    for i, piece in enumerate(LITERAL.split(stmt)):
        if i % 2:
            m = DATE.match(piece)
            if m:
                d, mo, y, h, mi, s = m.groups()
                piece = "'%s-%02d-%02d %02d:%s:%s'" % (y, int(mo), int(d), int(h or 0), mi or "00", s or "00")
            piece = ISO_DATE.sub(r"'\1 \2'", piece)
        else:
            top = TOP.search(piece)
            if top:
                limit = top.group(1)
                piece = TOP.sub("SELECT ", piece, count=1)
            piece = re.sub(r"^(\s*)DELETE\s+(?!FROM\b)", r"\1DELETE FROM ", piece, flags=re.I) if i == 0 else piece
            piece = re.sub(r"\bLEN\s*\(", "LENGTH(", piece, flags=re.I)
        out.append(piece)
    return "".join(out) + (" LIMIT " + limit if limit else "")


def b_varchar(s):
    data = s.encode("utf-16-le")
    return bytes([len(s)]) + data


def us_varchar(s):
    return struct.pack("<H", len(s)) + s.encode("utf-16-le")


def done(status, curcmd=0, count=0):
    return b"\xFD" + struct.pack("<HHQ", status, curcmd, count)


def error(message, number=50000):
    body = struct.pack("<iBB", number, 1, 16) + us_varchar(message) + b_varchar("sqlserver-standin") + b_varchar("") + struct.pack("<i", 1)
    return b"\xAA" + struct.pack("<H", len(body)) + body


def column_kind(values):
    kinds = set()
    for v in values:
        if v is None:
            continue
        if isinstance(v, bool) or isinstance(v, int):
            kinds.add("bigint" if not -2**31 <= v < 2**31 else "int")
        elif isinstance(v, (float, decimal.Decimal)):
            kinds.add("decimal")
        elif isinstance(v, datetime.datetime):
            kinds.add("datetime")
        else:
            kinds.add("text")
    if not kinds or "text" in kinds or ("datetime" in kinds and len(kinds) > 1):
        return "text"
    if "datetime" in kinds:
        return "datetime"
    if "decimal" in kinds:
        return "decimal"
    return "bigint" if "bigint" in kinds else "int"


def to_decimal(v):
    return v if isinstance(v, decimal.Decimal) else decimal.Decimal(repr(v) if isinstance(v, float) else v)


def result_set(names, rows):
    """COLMETADATA and ROW tokens for one result set."""
    cols = []
    meta = b"\x81" + struct.pack("<H", len(names))
    for idx, name in enumerate(names):
        values = [r[idx] for r in rows]
        kind = column_kind(values)
        scale = 0
        if kind == "decimal":
            scale = min(10, max([max(0, -to_decimal(v).normalize().as_tuple().exponent) for v in values if v is not None] + [0]))
            info = b"\x6A" + bytes([17, 38, scale])
        elif kind in ("int", "bigint"):
            info = b"\x26" + bytes([4 if kind == "int" else 8])
        elif kind == "datetime":
            info = b"\x6F\x08"
        else:
            info = b"\xE7\xFF\xFF" + COLLATION
        cols.append((kind, scale))
        meta += struct.pack("<IH", 0, 1) + info + b_varchar(name or "")
    out = [meta]
    for row in rows:
        data = [b"\xD1"]
        for (kind, scale), v in zip(cols, row):
            if kind in ("int", "bigint"):
                size = 4 if kind == "int" else 8
                data.append(b"\x00" if v is None else bytes([size]) + int(v).to_bytes(size, "little", signed=True))
            elif kind == "decimal":
                if v is None:
                    data.append(b"\x00")
                else:
                    n = int(to_decimal(v).scaleb(scale).to_integral_value(rounding=decimal.ROUND_HALF_UP))
                    data.append(bytes([17, 1 if n >= 0 else 0]) + abs(n).to_bytes(16, "little"))
            elif kind == "datetime":
                if v is None:
                    data.append(b"\x00")
                else:
                    days = (v.date() - datetime.date(1900, 1, 1)).days
                    secs = v.hour * 3600 + v.minute * 60 + v.second + v.microsecond / 1e6
                    data.append(b"\x08" + struct.pack("<iI", days, round(secs * 300)))
            else:
                if v is None:
                    data.append(b"\xFF" * 8)
                else:
                    text = str(v).encode("utf-16-le")
                    data.append(struct.pack("<Q", len(text)) + (struct.pack("<I", len(text)) + text if text else b"") + b"\x00\x00\x00\x00")
        out.append(b"".join(data))
    return b"".join(out)


CURCMD = {"SELECT": 0xC1, "INSERT": 0xC3, "DELETE": 0xC4, "UPDATE": 0xC5}


class Database:
    def __init__(self, folder, scripts):
        self.folder, self.scripts, self.connections = folder, scripts, {}

    def connection(self, name):
        key = name.lower()
        if key not in self.connections:
            path = os.path.join(self.folder, key + ".sqlite")
            new = not os.path.exists(path)
            con = sqlite3.connect(path, detect_types=sqlite3.PARSE_DECLTYPES, isolation_level=None, check_same_thread=False)
            self.connections[key] = con
            if new:
                for script in self.scripts.get(key, []):
                    with open(script, encoding="utf-8") as f:
                        for stmt in split_statements(f.read()):
                            con.execute(rewrite(stmt))
        return self.connections[key]

    def batch(self, name, sql):
        """Runs a batch and returns its response tokens."""
        statements = split_statements(sql)
        out = []
        with LOCK:
            con = self.connection(name)
            for n, stmt in enumerate(statements):
                more = 1 if n < len(statements) - 1 else 0
                try:
                    cur = con.execute(rewrite(stmt))
                    curcmd = CURCMD.get(stmt.split(None, 1)[0].upper(), 0)
                    if cur.description is not None:
                        rows = cur.fetchall()
                        out.append(result_set([d[0] for d in cur.description], rows))
                        out.append(done(0x10 | more, curcmd, len(rows)))
                    elif cur.rowcount >= 0:
                        out.append(done(0x10 | more, curcmd, cur.rowcount))
                    else:
                        out.append(done(more, curcmd))
                except Exception as ex:
                    out.append(error(str(ex)))
                    out.append(done(0x02))
                    break
            if not statements:
                out.append(done(0))
        return b"".join(out)


class Handler(socketserver.BaseRequestHandler):
    def read_message(self):
        kind, data = None, b""
        while True:
            head = self.recv_exact(8)
            if head is None:
                return None, None
            kind, status, length = head[0], head[1], struct.unpack(">H", head[2:4])[0]
            data += self.recv_exact(length - 8) or b""
            if status & 0x01:
                return kind, data

    def recv_exact(self, n):
        buf = b""
        while len(buf) < n:
            chunk = self.request.recv(n - len(buf))
            if not chunk:
                return None
            buf += chunk
        return buf

    def send(self, payload):
        step = PACKET - 8
        pieces = [payload[i:i + step] for i in range(0, len(payload), step)] or [b""]
        for n, piece in enumerate(pieces):
            status = 1 if n == len(pieces) - 1 else 0
            self.request.sendall(struct.pack(">BBHHBB", 4, status, len(piece) + 8, 0, (n + 1) % 256, 0) + piece)

    def handle(self):
        database = "master"
        while True:
            kind, data = self.read_message()
            if kind is None:
                return
            if kind == 0x12:  # PRELOGIN: no encryption
                opts = [(0, bytes([14, 0, 0, 0, 0, 0])), (1, b"\x02"), (2, b"\x00"), (3, b""), (4, b"\x00")]
                offset = len(opts) * 5 + 1
                head, body = b"", b""
                for token, value in opts:
                    head += struct.pack(">BHH", token, offset + len(body), len(value))
                    body += value
                self.send(head + b"\xFF" + body)
            elif kind == 0x10:  # LOGIN7
                off, cch = struct.unpack("<HH", data[68:72])
                if cch:
                    database = data[off:off + 2 * cch].decode("utf-16-le")
                ack_body = b"\x01" + bytes([0x74, 0, 0, 4]) + b_varchar("Microsoft SQL Server") + bytes([14, 0, 0, 0])
                env_db = b"\x01" + b_varchar(database) + b_varchar("master")
                env_size = b"\x04" + b_varchar(str(PACKET)) + b_varchar(str(PACKET))
                env_col = b"\x07" + bytes([5]) + COLLATION + b"\x00"
                tokens = b"".join(b"\xE3" + struct.pack("<H", len(e)) + e for e in (env_db, env_col, env_size))
                self.send(tokens + b"\xAD" + struct.pack("<H", len(ack_body)) + ack_body + done(0))
            elif kind == 0x01:  # SQL batch: ALL_HEADERS, then UTF-16LE text
                headers = struct.unpack("<I", data[:4])[0]
                sql = data[headers:].decode("utf-16-le")
                self.send(self.server.database.batch(database, sql))
            elif kind == 0x06:  # attention
                self.send(done(0x20))
            else:
                self.send(error("unsupported request %d" % kind) + done(0x02))


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


def main():
    port, folder = int(sys.argv[1]), sys.argv[2]
    os.makedirs(folder, exist_ok=True)
    scripts = {}
    for arg in sys.argv[3:]:
        name, path = arg.split("=", 1)
        scripts.setdefault(name.lower(), []).append(path)
    server = Server(("127.0.0.1", port), Handler)
    server.database = Database(folder, scripts)
    print("sqlserver stand-in on 127.0.0.1,%d" % port, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
