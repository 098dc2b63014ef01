"""SQL Server stand-in (no SQL Server can be had here): a small TDS 7.4 endpoint that Mono's
System.Data.SqlClient logs in to (no encryption, any user and password), taking SQL batches, RPC
calls (sp_executesql and stored procedures) and transaction requests, and running them for real on
SQLite, one database file per catalog (<dir>/<catalog>.db). The few T-SQL forms the program's SQL uses
are rewritten to SQLite; a CREATE PROCEDURE is stored and its body run on each call. Files given with
--init (T-SQL, batches split by GO) are run into each database when it is first opened.
Usage: python3 tds_server.py [--host 127.0.0.1] [--port 1433] [--dir DIR] [--init FILE ...]
"""
import argparse
import datetime
import os
import re
import socketserver
import sqlite3
import struct
import threading

COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])  # SQL_Latin1_General_CP1_CI_AS, code page 1252
BASE = datetime.datetime(1900, 1, 1)
TABLES_VIEW = ("(SELECT 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE FROM sqlite_master "
               "WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\\_\\_%' ESCAPE '\\')")
ERRORS = [("NOT NULL", 515), ("UNIQUE", 2627), ("already exists", 2714), ("no such table", 208),
          ("no such column", 207), ("syntax error", 102)]
args = None
init_done = set()
init_lock = threading.Lock()


class SqlError(Exception):
    def __init__(self, message, number=50000):
        super().__init__(message)
        self.number = number


# ---------------------------------------------------------------- T-SQL to SQLite

def rewrite(sql):
    """Rewrites the T-SQL forms the program uses into SQLite."""
    sql = re.sub(r"(?i)\bSET\s+(NO_BROWSETABLE|FMTONLY)\s+(ON|OFF)\s*;?", "", sql)
    sql = re.sub(r"(?i)\[?\bdbo\]?\s*\.\s*", "", sql)
    sql = re.sub(r"\[([^\]]+)\]", r' "\1" ', sql)
    sql = re.sub(r"(?i)\"?\b(?:big)?int\b\"?\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER PRIMARY KEY AUTOINCREMENT", sql)
    sql = re.sub(r"(?i)\(\s*max\s*\)", "", sql)
    sql = re.sub(r"(?i)\bGETDATE\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')", sql)
    sql = re.sub(r"(?i)\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", sql)
    sql = re.sub(r"(?i)\bINFORMATION_SCHEMA\s*\.\s*TABLES\b", TABLES_VIEW, sql)
    return re.sub(r"(?i)\bN'", "'", sql)


def split_statements(sql):
    """Splits a batch on the semicolons that end complete statements."""
    statements, current = [], ""
    for part in sql.split(";"):
        current += part + ";"
        if sqlite3.complete_statement(current):
            if current.strip(" \t\r\n;"):
                statements.append(current.strip())
            current = ""
    if current.strip(" \t\r\n;"):
        statements.append(current.strip(" \t\r\n;"))
    return statements


PROC = re.compile(r"(?is)^\s*CREATE\s+(?:OR\s+ALTER\s+)?PROC(?:EDURE)?\s+([\w\[\]\.]+)(.*?)\bAS\b(.*)$")


def store_procedure(db, sql):
    """Keeps a CREATE PROCEDURE in the table __procedures: its name and its body."""
    m = PROC.match(sql)
    name = m.group(1).replace("[", "").replace("]", "").split(".")[-1]
    body = re.sub(r"(?is)^\s*BEGIN\b(.*)\bEND\s*;?\s*$", r"\1", m.group(3))
    db.execute("CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)")
    db.execute("INSERT OR REPLACE INTO __procedures VALUES (?, ?)", (name, body))


def open_database(catalog):
    path = os.path.join(args.dir, re.sub(r"[^\w.-]", "_", catalog or "master") + ".db")
    if not os.path.exists(path):
        init_done.discard(path)
    db = sqlite3.connect(path, isolation_level=None, check_same_thread=False, timeout=30)
    db.execute("PRAGMA journal_mode=WAL")
    with init_lock:
        if path not in init_done:
            for file in args.init:
                with open(file, encoding="utf-8-sig") as f:
                    for batch in re.split(r"(?im)^\s*GO\s*$", f.read()):
                        try:
                            run_batch(db, batch, {})
                        except SqlError as e:
                            if e.number != 2714:
                                raise
            init_done.add(path)
    return db


def run_batch(db, sql, params):
    """Runs each statement; returns (columns, rows, row count, TDS command) per statement."""
    if PROC.match(sql):
        store_procedure(db, sql)
        return [(None, None, -1, 0)]
    results = []
    for statement in split_statements(rewrite(sql)):
        if re.match(r"(?i)^SET\s+\w+", statement) and not re.match(r"(?i)^SET\s+\w+\s*=", statement):
            continue  # session options (SET NOCOUNT ON, ...) change nothing here
        try:
            cursor = db.execute(statement, {k: v for k, v in params.items() if re.search("@" + re.escape(k) + r"\b", statement)})
            if cursor.description:
                rows = cursor.fetchall()
                results.append((columns(db, statement, cursor.description, rows), rows, len(rows), 0xC1))
            else:
                verb = statement.split(None, 1)[0].upper()
                command = {"INSERT": 0xC3, "DELETE": 0xC4, "UPDATE": 0xC5}.get(verb, 0)
                results.append((None, None, cursor.rowcount if command else -1, command))
        except sqlite3.Error as e:
            if "non-constant default" in str(e):
                add_column_with_default(db, statement)
                results.append((None, None, -1, 0))
                continue
            raise SqlError(str(e), next((n for text, n in ERRORS if text in str(e)), 50000))
    return results


def add_column_with_default(db, statement):
    """ALTER TABLE ... ADD col type NOT NULL DEFAULT (GETDATE()): SQLite takes no such default on an added
    column, so the column is added, filled, and a trigger fills it on each insert that leaves it empty."""
    m = re.match(r"(?is)^ALTER\s+TABLE\s+(.+?)\s+ADD\s+(?:COLUMN\s+)?(\S+)\s+(.*?)\s*(?:NOT\s+NULL\s+)?DEFAULT\s*(\(.*\))\s*;?$",
                 statement)
    if m is None:
        raise SqlError("The stand-in cannot add this column: " + statement, 50000)
    table, column, kind, default = m.groups()
    trigger = '"%s_%s_default"' % (table.strip('" '), column.strip('" '))
    db.execute("ALTER TABLE %s ADD COLUMN %s %s" % (table, column, kind))
    db.execute("UPDATE %s SET %s = %s" % (table, column, default))
    db.execute("CREATE TRIGGER %s AFTER INSERT ON %s FOR EACH ROW WHEN NEW.%s IS NULL BEGIN UPDATE %s SET %s = %s "
               "WHERE rowid = NEW.rowid; END" % (trigger, table, column, table, column, default))


def columns(db, statement, description, rows):
    """Names and SQL types of a result set: declared types of a probe view, else the values."""
    declared = []
    try:
        probe = re.sub(r"@\w+", "NULL", statement.rstrip(";"))
        db.execute('CREATE TEMP VIEW "__probe" AS ' + probe)
        declared = [r[2] for r in db.execute('PRAGMA temp.table_info("__probe")')]
    except sqlite3.Error:
        pass
    finally:
        db.execute('DROP VIEW IF EXISTS temp."__probe"')
    cols = []
    for i, d in enumerate(description):
        t = (declared[i] if i < len(declared) else "").upper()
        values = [r[i] for r in rows if r[i] is not None]
        if "INT" in t:
            kind = "bigint" if "BIG" in t else "int"
        elif any(w in t for w in ("FLOAT", "REAL", "DOUB", "DEC", "NUM", "MONEY")):
            kind = "float"
        elif "BIT" in t or "BOOL" in t:
            kind = "bit"
        elif "DATE" in t or "TIME" in t:
            kind = "datetime"
        elif t or not values:
            kind = "nvarchar"
        elif all(isinstance(v, str) and re.match(r"\d{4}-\d\d-\d\d[ T]\d\d:\d\d", v) for v in values):
            kind = "datetime"
        elif all(isinstance(v, int) for v in values):
            kind = "int" if all(-2 ** 31 <= v < 2 ** 31 for v in values) else "bigint"
        elif all(isinstance(v, (int, float)) for v in values):
            kind = "float"
        else:
            kind = "nvarchar"
        if kind == "int" and any(isinstance(v, int) and not -2 ** 31 <= v < 2 ** 31 for v in values):
            kind = "bigint"
        cols.append((d[0], kind))
    return cols


def call_procedure(db, name, params):
    row = None
    try:
        row = db.execute("SELECT body FROM __procedures WHERE name = ?", (name,)).fetchone()
    except sqlite3.Error:
        pass
    if row is None:
        raise SqlError("Could not find stored procedure '%s'." % name, 2812)
    return run_batch(db, row[0], params)


# ---------------------------------------------------------------- TDS encoding

def b_varchar(s):
    data = (s or "").encode("utf-16-le")
    return bytes([len(data) // 2]) + data


def us_varchar(s):
    data = (s or "").encode("utf-16-le")
    return struct.pack("<H", len(data) // 2) + data


def token(kind, payload):
    return bytes([kind]) + struct.pack("<H", len(payload)) + payload


def done(kind, status, count=-1, command=0):
    return struct.pack("<BHHQ", kind, status | (0x10 if count >= 0 else 0), command, max(count, 0))


def error_token(message, number):
    return token(0xAA, struct.pack("<iBB", number, 1, 16) + us_varchar(message) + b_varchar("sqlserver-standin")
                 + b_varchar("") + struct.pack("<i", 1))


def env_change(kind, new, old):
    return token(0xE3, bytes([kind]) + new + old)


def to_datetime(v):
    if isinstance(v, datetime.datetime):
        return v
    try:
        return datetime.datetime.fromisoformat(str(v).strip().replace("/", "-"))
    except ValueError:
        return None


def encode_value(kind, v):
    if v is None:
        return b"\xff\xff" if kind == "nvarchar" else b"\x00"
    if kind == "int":
        return b"\x04" + struct.pack("<i", int(v))
    if kind == "bigint":
        return b"\x08" + struct.pack("<q", int(v))
    if kind == "float":
        return b"\x08" + struct.pack("<d", float(v))
    if kind == "bit":
        return b"\x01" + bytes([1 if v not in (0, "0", "false", "False") else 0])
    if kind == "datetime":
        d = to_datetime(v)
        if d is None:
            return b"\x00"
        delta = d - BASE
        return b"\x08" + struct.pack("<iI", delta.days, round((delta.seconds + delta.microseconds / 1e6) * 300))
    data = (v.decode("utf-8", "replace") if isinstance(v, bytes) else str(v)).encode("utf-16-le")
    return struct.pack("<H", len(data)) + data


def result_set(cols, rows):
    out = bytearray(b"\x81" + struct.pack("<H", len(cols)))
    for name, kind in cols:
        out += struct.pack("<IH", 0, 0x0009)  # user type; flags: nullable, read/write
        out += {"int": b"\x26\x04", "bigint": b"\x26\x08", "float": b"\x6d\x08", "bit": b"\x68\x01",
                "datetime": b"\x6f\x08"}.get(kind, b"\xe7\x40\x1f" + COLLATION)
        out += b_varchar(name)
    for row in rows:
        out += b"\xd1"
        for (name, kind), v in zip(cols, row):
            if kind == "nvarchar" and v is not None and len(str(v)) > 4000:
                v = str(v)[:4000]
            out += encode_value(kind, v)
    return bytes(out)


def encode_results(results, kind, last_status):
    """Each statement's result set and DONE (DONEINPROC in a call); the last DONE gets last_status."""
    out = bytearray()
    for i, (cols, rows, count, command) in enumerate(results):
        if cols is not None:
            out += result_set(cols, rows)
        out += done(kind, 0x01 if i < len(results) - 1 else last_status, count, command)
    return bytes(out)


# ---------------------------------------------------------------- TDS decoding

class Reader:
    def __init__(self, data, pos=0):
        self.data, self.pos = data, pos

    def take(self, n):
        chunk = self.data[self.pos:self.pos + n]
        self.pos += n
        return chunk

    def unpack(self, fmt):
        return struct.unpack("<" + fmt, self.take(struct.calcsize("<" + fmt)))[0]

    def text(self, chars):
        return self.take(chars * 2).decode("utf-16-le")

    def plp(self):
        total = self.unpack("Q")
        if total == 0xFFFFFFFFFFFFFFFF:
            return None
        data = bytearray()
        while True:
            n = self.unpack("I")
            if n == 0:
                return bytes(data)
            data += self.take(n)

    def skip_headers(self):
        self.take(self.unpack("I") - 4)


def read_param_value(r):
    """Reads one RPC parameter's TYPE_INFO and value (the types the program sends: int, datetime, varchar,
    nvarchar) into a Python value for SQLite."""
    t = r.unpack("B")
    if t in (0x26, 0x6F):
        r.take(1)
        n = r.unpack("B")
        raw = r.take(n)
        if n == 0:
            return None
        if t == 0x26:
            return int.from_bytes(raw, "little", signed=n > 1)
        days, ticks = struct.unpack("<iI", raw)
        return (BASE + datetime.timedelta(days=days, milliseconds=round(ticks * 10 / 3))).strftime("%Y-%m-%d %H:%M:%S.%f")[:-3]
    if t in (0xA7, 0xE7):
        size = r.unpack("H")
        r.take(5)
        if size == 0xFFFF:
            raw = r.plp()
        else:
            n = r.unpack("H")
            raw = None if n == 0xFFFF else r.take(n)
        if raw is None:
            return raw
        return raw.decode("utf-16-le") if t == 0xE7 else raw.decode("cp1252")
    raise SqlError("The stand-in does not take parameters of TDS type 0x%02X." % t, 8016)


# ---------------------------------------------------------------- connection

PROC_IDS = {10: "sp_executesql", 11: "sp_prepare", 12: "sp_execute", 13: "sp_prepexec", 15: "sp_unprepare"}


class Handler(socketserver.BaseRequestHandler):
    packet_size = 4096

    def read_message(self):
        kind, payload = None, bytearray()
        while True:
            header = self.recv_exact(8)
            if header is None:
                return None, None
            kind, status, length = struct.unpack(">BBH", header[:4])
            payload += self.recv_exact(length - 8) or b""
            if status & 0x01:
                return kind, bytes(payload)

    def recv_exact(self, n):
        data = bytearray()
        while len(data) < n:
            chunk = self.request.recv(n - len(data))
            if not chunk:
                return None
            data += chunk
        return bytes(data)

    def send(self, payload, kind=0x04):
        size = self.packet_size - 8
        chunks = [payload[i:i + size] for i in range(0, len(payload), size)] or [b""]
        for i, chunk in enumerate(chunks):
            status = 0x01 if i == len(chunks) - 1 else 0x00
            self.request.sendall(struct.pack(">BBHHBB", kind, status, len(chunk) + 8, 0x33, (i + 1) % 256, 0) + chunk)

    def handle(self):
        self.db, self.prepared = None, []
        try:
            while True:
                kind, payload = self.read_message()
                if kind is None:
                    return
                if kind == 0x12:
                    self.send(self.prelogin())
                elif kind == 0x10:
                    self.send(self.login(payload))
                elif kind == 0x06:
                    self.send(done(0xFD, 0x20))
                else:
                    self.send(self.request_reply(kind, payload))
        except (ConnectionError, OSError):
            pass
        finally:
            if self.db is not None:
                self.db.close()

    def prelogin(self):
        options = [(0, bytes([16, 0, 0x10, 0x00, 0, 0])), (1, b"\x02"), (2, b"\x00"), (3, b""), (4, b"\x00")]
        offset = len(options) * 5 + 1
        head, body = bytearray(), bytearray()
        for option, data in options:
            head += struct.pack(">BHH", option, offset + len(body), len(data))
            body += data
        return bytes(head + b"\xff" + body)

    def login(self, payload):
        self.packet_size = min(max(struct.unpack_from("<I", payload, 8)[0], 512), 32767)
        offset, length = struct.unpack_from("<HH", payload, 68)
        catalog = payload[offset:offset + length * 2].decode("utf-16-le") or "master"
        try:
            self.db = open_database(catalog)
        except (SqlError, sqlite3.Error, OSError) as e:
            return error_token("Cannot open database \"%s\": %s" % (catalog, e), 4060) + done(0xFD, 0x02)
        size = str(self.packet_size)
        return (env_change(1, b_varchar(catalog), b_varchar("master"))
                + env_change(7, bytes([5]) + COLLATION, b"\x00")
                + env_change(4, b_varchar(size), b_varchar(size))
                + token(0xAD, b"\x01" + bytes([0x74, 0, 0, 4]) + b_varchar("Microsoft SQL Server") + bytes([16, 0, 0x10, 0]))
                + done(0xFD, 0x00))

    def request_reply(self, kind, payload):
        r = Reader(payload)
        r.skip_headers()
        try:
            if kind == 0x01:
                results = run_batch(self.db, r.text((len(payload) - r.pos) // 2), {})
                return encode_results(results, 0xFD, 0x00) if results else done(0xFD, 0x00)
            if kind == 0x0E:
                return self.transaction(r)
            if kind == 0x03:
                return self.rpc(r)
            raise SqlError("The stand-in does not take TDS messages of type 0x%02X." % kind, 8009)
        except SqlError as e:
            return error_token(str(e), e.number) + done(0xFE if kind == 0x03 else 0xFD, 0x02)

    def transaction(self, r):
        request = r.unpack("H")
        descriptor = struct.pack("<Q", threading.get_ident() & 0xFFFFFFFF)
        if request == 5:
            self.db.execute("BEGIN")
            return env_change(8, b"\x08" + descriptor, b"\x00") + done(0xFD, 0x00)
        if self.db.in_transaction:
            self.db.execute("COMMIT" if request == 7 else "ROLLBACK")
        return env_change(9 if request == 7 else 10, b"\x00", b"\x08" + descriptor) + done(0xFD, 0x00)

    def rpc(self, r):
        length = r.unpack("H")
        name = PROC_IDS.get(r.unpack("H"), "") if length == 0xFFFF else r.text(length)
        r.take(2)
        params = []
        while r.pos < len(r.data) and r.data[r.pos] not in (0x80, 0xFF, 0xFE):
            pname = r.text(r.unpack("B"))
            r.take(1)
            params.append((pname.lstrip("@"), read_param_value(r)))
        name = name.replace("[", "").replace("]", "").split(".")[-1].lower()
        values = [v for _, v in params]
        handle = b""
        if name == "sp_executesql":
            results = run_batch(self.db, values[0], dict(params[2:]))
        elif name in ("sp_prepare", "sp_prepexec"):
            # A prepared statement is kept on the connection; its handle goes back as the output value.
            self.prepared.append(values[2])
            handle = b"\xac" + struct.pack("<H", 0) + b_varchar("@handle") + b"\x01" + struct.pack("<IH", 0, 0x0009) \
                + b"\x26\x04\x04" + struct.pack("<i", len(self.prepared))
            results = run_batch(self.db, values[2], dict(params[3:])) if name == "sp_prepexec" else []
        elif name == "sp_execute":
            results = run_batch(self.db, self.prepared[values[0] - 1], dict(params[1:]))
        elif name == "sp_unprepare":
            results = []
        else:
            results = call_procedure(self.db, name, dict(params))
        return encode_results(results, 0xFF, 0x01) + b"\x79" + struct.pack("<i", 0) + handle + done(0xFE, 0x00, -1, 0xE0)


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


def main():
    global args
    parser = argparse.ArgumentParser(description="SQL Server stand-in over SQLite")
    parser.add_argument("--host", default="127.0.0.1")
    parser.add_argument("--port", type=int, default=1433)
    parser.add_argument("--dir", default="/var/tmp/backend/sqlserver")
    parser.add_argument("--init", nargs="*", default=[])
    args = parser.parse_args()
    os.makedirs(args.dir, exist_ok=True)
    with Server((args.host, args.port), Handler) as server:
        server.serve_forever()


if __name__ == "__main__":
    main()
