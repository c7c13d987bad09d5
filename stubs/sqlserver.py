#!/usr/bin/env python3
"""A stand-in for Microsoft SQL Server, for the README's start and the tests: it is not SQL Server.

It speaks the part of TDS 7.4 that Mono's SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL
batches, sp_executesql with NVARCHAR and DATETIME parameters, attention) on 127.0.0.1 and runs the
project's T-SQL in SQLite, one file a database: that database's data file (.mdf). Only the T-SQL
that the project uses and SQLite does not read is translated: three-part names, UPDATE ... FROM ...
INNER JOIN, ISNULL, dates, and the RESTORE and ALTER DATABASE statements of frmEOY.CreateNewDB.
Its list of databases stays in its working folder.

    python3 sqlserver.py [--port N] [script.sql ...]

It runs the scripts (statements split on GO lines or a closing ';'; USE [Db]; ':r file' takes in
another script), then serves. Run it in the program's working folder: paths are read as Mono reads
them for the program, a drive path such as C:\\X\\Y.mdf naming a file of that literal name there.
"""
import argparse, datetime, json, os, re, shutil, socketserver, sqlite3, struct, threading

CATALOG = 'sqlserver.databases.json'  # {name: {"files": [[logical, file], ...], "pending": {}, "online": true}}
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])  # SQL_Latin1_General_CP1_CI_AS
lock = threading.RLock()
databases = json.load(open(CATALOG)) if os.path.exists(CATALOG) else {}


class SqlError(Exception):
    def __init__(self, message, number=50000):
        super().__init__(message)
        self.number = number


def disk(path):
    """A path as Mono resolves it for the program: a drive path stays literal, others take '/'."""
    return path if re.match(r'[A-Za-z]:\\', path) else path.replace('\\', '/')


def find(name, online=True):
    key = next((k for k in databases if k.lower() == name.lower()), None)
    if key is None or (online and not databases[key]['online']):
        raise SqlError(f'Database \'{name}\' does not exist or is offline.', 911)
    return key


def save():
    with open(CATALOG, 'w') as f:
        json.dump(databases, f, indent=1)


def server_statement(sql):
    """RESTORE DATABASE and ALTER DATABASE, as SQL Server does them; False for any other statement."""
    m = re.match(r"RESTORE DATABASE \[(.+?)\] FROM DISK = '(.+?)' WITH (.*)$", sql, re.S | re.I)
    if m:
        files = re.findall(r"MOVE '(.+?)' TO '(.+?)'", m.group(3), re.I)
        shutil.copyfile(disk(m.group(2)), disk(files[0][1]))
        for logical, path in files[1:]:
            open(disk(path), 'w').close()
        for old in [k for k in databases if k.lower() == m.group(1).lower()]:
            del databases[old]
        databases[m.group(1)] = {'files': [list(f) for f in files], 'pending': {}, 'online': True}
        save()
        return True
    m = re.match(r'ALTER DATABASE \[(.+?)\] (.*)$', sql, re.S | re.I)
    if not m:
        return False
    db, action = databases[find(m.group(1), False)], m.group(2).strip()
    name = lambda s: s.strip().strip("'[]")
    if a := re.match(r'MODIFY FILE \(NAME = (.+?), FILENAME = (.+)\)$', action, re.I):
        db['pending'][name(a.group(1))] = name(a.group(2))
    elif a := re.match(r'MODIFY FILE \(NAME = (.+?), NEWNAME = (.+)\)$', action, re.I):
        for f in db['files']:
            if f[0].lower() == name(a.group(1)).lower():
                f[0] = name(a.group(2))
    elif re.match(r'SET OFFLINE', action, re.I):
        db['online'] = False
    elif re.match(r'SET ONLINE$', action, re.I):
        for f in db['files']:
            f[1] = db['pending'].pop(f[0], f[1])
            if not os.path.exists(disk(f[1])):
                save()
                raise SqlError(f'Unable to open the physical file "{f[1]}".', 5120)
        db['online'] = True
    elif a := re.match(r'MODIFY NAME = \[(.+)\]$', action, re.I):
        if any(k.lower() == a.group(1).lower() for k in databases):
            raise SqlError(f"The database name '{a.group(1)}' already exists.", 1801)
        databases[a.group(1)] = databases.pop(find(m.group(1), False))
    else:
        raise SqlError('The stand-in does not know: ALTER DATABASE ' + action)
    save()
    return True


DATES = re.compile(r"'(?:(\d{1,2})/(\d{1,2})/(\d{4})|(\d{4})-(\d{2})-(\d{2}))"
                   r"(?:[ T](\d{1,2}):(\d{2}):(\d{2})(?: ?([AP]M))?)?'")


def date(m):
    """A quoted M/d/yyyy [h:mm:ss [AM|PM]] or yyyy-MM-dd [HH:mm:ss] as 'yyyy-MM-dd HH:mm:ss'."""
    mo, d, y, y2, mo2, d2, h, mi, s, pm = m.groups()
    y, mo, d = (y2, mo2, d2) if y2 else (y, mo, d)
    h = int(h or 0) % 12 + (12 if pm == 'PM' else 0) if pm else int(h or 0)
    return "'%s-%02d-%02d %02d:%s:%s'" % (y, int(mo), int(d), h, mi or '00', s or '00')


def translate(sql, current):
    """T-SQL to SQLite; returns the statement and the databases that it names besides the current one."""
    sql = DATES.sub(date, sql)
    sql = re.sub(r'\bISNULL\s*\(', 'IFNULL(', sql, flags=re.I)
    m = re.match(r'UPDATE (\w+) SET (.*?) FROM (\S+) \1 INNER JOIN (\S+) (\w+) ON (.*?) WHERE (.*)$', sql, re.S | re.I)
    if m:
        a = m.group(1)
        sets = re.sub(r'\b%s\.(\[\w+\])\s*=' % a, r'\1=', m.group(2))
        sql = f'UPDATE {m.group(3)} AS {a} SET {sets} FROM {m.group(4)} AS {m.group(5)} WHERE ({m.group(6)}) AND ({m.group(7)})'
    named = set()

    def three_part(m):
        if m.group(1).lower() == current.lower():
            return '[main].'
        named.add(find(m.group(1)))
        return '[%s].' % m.group(1)
    return re.sub(r'\[([^\]]+)\]\.\[dbo\]\.', three_part, sql), named


def connect(name):
    return sqlite3.connect(':memory:' if name == 'master' else disk(databases[find(name)]['files'][0][1]),
                           isolation_level=None, check_same_thread=False, timeout=30)


def execute(conn, current, sql, params={}):
    """Runs one statement, its parameters named without '@'; returns (columns, rows) for a result
    set, else the row count (-1: none)."""
    sql = re.sub(r'^\s*--.*$', '', sql, flags=re.M).strip().rstrip(';')
    with lock:
        if server_statement(sql):
            return -1
        sql, named = translate(sql, current)
        files = {n: disk(databases[n]['files'][0][1]) for n in named}
    for n, f in files.items():
        conn.execute('ATTACH ? AS [%s]' % n.replace(']', ']]'), (f,))
    try:
        cur = conn.execute(sql, params)
        if cur.description:
            return [d[0] for d in cur.description], cur.fetchall()
        return cur.rowcount
    except sqlite3.Error as e:
        raise SqlError(str(e)) from e
    finally:
        for n in files:
            conn.execute('DETACH [%s]' % n.replace(']', ']]'))


def statements(text):
    """A script's statements: split on GO lines and on a ';' that closes a line."""
    return [s for s in re.split(r'^\s*GO\s*$|;\s*$', text, flags=re.M | re.I) if s.strip()]


def run_script(path, current='master'):
    conn = connect(current)
    for sql in statements(open(path).read()):
        for part in re.split(r'^(\s*(?:USE \[.+?\]|:r .+?)\s*)$', sql, flags=re.M | re.I):
            if m := re.match(r'\s*USE \[(.+?)\]', part, re.I):
                current, conn = m.group(1), connect(m.group(1))
            elif m := re.match(r'\s*:r (.+)', part):
                run_script(m.group(1).strip(), current)
            elif part.strip():
                execute(conn, current, part)


# ---- TDS ----------------------------------------------------------------------------------------

def b_varchar(s):
    return bytes([len(s)]) + s.encode('utf-16le')


def token(kind, body):
    return bytes([kind]) + struct.pack('<H', len(body)) + body


def done(status=0, count=0, curcmd=0):
    return struct.pack('<BHHQ', 0xFD, status, curcmd, count)


def error(e):
    text = str(e)
    body = struct.pack('<iBBH', e.number if isinstance(e, SqlError) else 50000, 1, 16, len(text))
    return token(0xAA, body + text.encode('utf-16le') + b_varchar('stand-in') + b_varchar('') + struct.pack('<i', 1))


def result(columns, rows):
    kinds = []
    for i in range(len(columns)):
        values = [r[i] for r in rows if r[i] is not None]
        kinds.append('int' if values and all(type(v) is int for v in values) else
                     'float' if values and all(type(v) in (int, float) for v in values) else 'text')
    out = bytearray(b'\x81' + struct.pack('<H', len(columns)))
    for name, kind in zip(columns, kinds):
        out += struct.pack('<IH', 0, 1) + {'int': b'\x26\x08', 'float': b'\x6D\x08'}.get(
            kind, b'\xE7' + struct.pack('<H', 8000) + COLLATION) + b_varchar(name[:128])
    for row in rows:
        out += b'\xD1'
        for v, kind in zip(row, kinds):
            if v is None:
                out += b'\xFF\xFF' if kind == 'text' else b'\x00'
            elif kind == 'text':
                text = str(v).encode('utf-16le')
                out += struct.pack('<H', len(text)) + text
            else:
                out += b'\x08' + struct.pack('<q' if kind == 'int' else '<d', v)
    return bytes(out) + done(0x10, len(rows), 0xC1)


class Tds(socketserver.BaseRequestHandler):
    def read(self):
        """One message (its packets joined): (type, payload), or (None, b'') when the client has gone."""
        kind, data = None, b''
        while True:
            head = self.exact(8)
            if len(head) < 8:
                return None, b''
            kind, status, length = head[0], head[1], struct.unpack('>H', head[2:4])[0]
            data += self.exact(length - 8)
            if status & 1:
                return kind, data

    def exact(self, n):
        data = b''
        while len(data) < n:
            chunk = self.request.recv(n - len(data))
            if not chunk:
                break
            data += chunk
        return data

    def send(self, payload):
        step = self.size - 8
        for i in range(0, max(len(payload), 1), step):
            part = payload[i:i + step]
            last = 1 if i + step >= len(payload) else 0
            self.request.sendall(struct.pack('>BBHHBB', 4, last, len(part) + 8, 0, 1, 0) + part)

    def handle(self):
        self.size, self.db, self.conn = 4096, 'master', None
        while True:
            kind, data = self.read()
            if kind is None:
                return
            if kind == 0x12:  # PRELOGIN: version, and encryption 0x02 (not supported)
                self.send(bytes([0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 0xFF, 15, 0, 7, 0xD0, 0, 0, 2]))
            elif kind == 0x10:
                self.login(data)
            elif kind == 0x01:
                self.batch(data[struct.unpack('<I', data[:4])[0]:].decode('utf-16le'))
            elif kind == 0x03:
                self.rpc(data[struct.unpack('<I', data[:4])[0]:])
            elif kind == 0x06:  # attention: each batch has already run to its end
                self.send(done(0x20))

    def login(self, data):
        self.size = struct.unpack('<I', data[8:12])[0] or 4096
        at, chars = struct.unpack('<HH', data[68:72])
        name = data[at:at + 2 * chars].decode('utf-16le') or 'master'
        try:
            with lock:
                self.db = name if name.lower() == 'master' else find(name)
                self.conn = connect(self.db)
        except SqlError:
            e = SqlError(f'Cannot open database "{name}" requested by the login. The login failed.', 4060)
            return self.send(error(e) + done(2))
        size = str(self.size)
        self.send(token(0xE3, b'\x01' + b_varchar(self.db) + b_varchar('master'))
                  + token(0xE3, b'\x07\x05' + COLLATION + b'\x00')
                  + token(0xE3, b'\x04' + b_varchar(size) + b_varchar(size))
                  + token(0xAD, b'\x01\x74\x00\x00\x04' + b_varchar('Microsoft SQL Server') + bytes([15, 0, 7, 0xD0]))
                  + done())

    def rpc(self, data):
        """sp_executesql (proc id 10), as SqlClient sends a command with parameters: the statement,
        the declarations, then the values."""
        if data[:4] != b'\xff\xff\x0a\x00':
            return self.send(error(SqlError('The stand-in runs only sp_executesql.')) + done(2))
        at, values = 6, []  # after the proc id and the option flags
        while at < len(data):
            name = data[at + 1:at + 1 + 2 * data[at]].decode('utf-16le').lstrip('@')
            at += 2 + 2 * data[at]  # name, status
            if data[at] == 0xE7:  # NVARCHAR: max length, collation, length, UCS-2 text
                n = struct.unpack('<H', data[at + 8:at + 10])[0]
                value, at = data[at + 10:at + 10 + n].decode('utf-16le'), at + 10 + n
            elif data[at] == 0x6F and data[at + 2] == 8:  # DATETIME: days since 1900, 1/300 seconds
                days, ticks = struct.unpack('<iI', data[at + 3:at + 11])
                value = datetime.datetime(1900, 1, 1) + datetime.timedelta(days=days, seconds=ticks / 300)
                value, at = value.strftime('%Y-%m-%d %H:%M:%S'), at + 11
            else:
                return self.send(error(SqlError('The stand-in does not know parameter type 0x%02X.' % data[at])) + done(2))
            values.append((name, value))
        self.batch(values[0][1], dict(values[2:]))

    def batch(self, sql, params={}):
        try:
            answer = execute(self.conn, self.db, sql, params)
            self.send(result(*answer) if isinstance(answer, tuple) else done(0x10 if answer >= 0 else 0, max(answer, 0)))
        except Exception as e:
            self.send(error(e) + done(2))


if __name__ == '__main__':
    args = argparse.ArgumentParser(description='A stand-in for SQL Server over SQLite.')
    args.add_argument('--port', type=int, default=1433)
    args.add_argument('scripts', nargs='*')
    args = args.parse_args()
    for script in args.scripts:
        run_script(script)
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    socketserver.ThreadingTCPServer.daemon_threads = True
    with socketserver.ThreadingTCPServer(('127.0.0.1', args.port), Tds) as server:
        print('listening on 127.0.0.1:%d' % args.port, flush=True)
        server.serve_forever()
