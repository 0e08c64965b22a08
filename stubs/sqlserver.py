#!/usr/bin/env python3
# Stand-in for Microsoft SQL Server: a TDS 7.4 listener on 127.0.0.1 that runs each statement on
# SQLite, one file <folder>/<name>.db a database ("master" is virtual). Enough TDS for Mono's
# System.Data.SqlClient and enough T-SQL for the installer and the subset in shared/DESIGN.md.
# Usage: python3 sqlserver.py <data folder> [port, default 1433]
import datetime, decimal, os, re, socketserver, sqlite3, struct, sys

COLLATION = b'\x09\x04\xd0\x00\x34'  # SQL_Latin1_General_CP1_CI_AS
DAY0 = datetime.datetime(1900, 1, 1)


class Big(int):
    pass


sqlite3.register_converter('BIGINT', Big)
sqlite3.register_converter('BIT', lambda b: bool(int(b)))
sqlite3.register_converter('DECIMAL', lambda b: decimal.Decimal(b.decode()))
sqlite3.register_converter('DATETIME', lambda b: datetime.datetime.fromisoformat(b.decode()))


def bvar(s):
    return bytes([len(s)]) + s.encode('utf-16-le')


def token(kind, body):
    return bytes([kind]) + struct.pack('<H', len(body)) + body


def done(status, cmd, count, kind=0xfd):
    return struct.pack('<BHHQ', kind, status, cmd, count)


def error(text, number=50000):
    text = text[:2000]
    return token(0xaa, struct.pack('<iBBH', number, 1, 16, len(text)) + text.encode('utf-16-le') + bvar('sqlserver.py') + bvar('') + struct.pack('<i', 1))


def env(kind, new, old):
    return token(0xe3, bytes([kind]) + bvar(new) + bvar(old))


def varbinary(raw):
    return struct.pack('<H', len(raw)) + raw


def column(values):
    # (TYPE_INFO, encoder) for a result column, from its values (typed by the declared type's converter)
    present = [v for v in values if v is not None]
    first = present[0] if present else 0
    null = b'\0'
    if any(isinstance(v, float) for v in present) and isinstance(first, (int, decimal.Decimal)):
        first = 0.0
    if isinstance(first, bool):
        info, encode = b'\x68\x01', lambda v: b'\x01' + bytes([bool(v)])
    elif isinstance(first, int):
        size = 8 if isinstance(first, Big) or any(not -2 ** 31 <= v < 2 ** 31 for v in present) else 4
        info, encode = bytes([0x26, size]), lambda v: bytes([size]) + int(v).to_bytes(size, 'little', signed=True)
    elif isinstance(first, float):
        info, encode = b'\x6d\x08', lambda v: b'\x08' + struct.pack('<d', v)
    elif isinstance(first, decimal.Decimal):
        scale = min(38, max([0] + [-v.as_tuple().exponent for v in present]))
        info = bytes([0x6a, 17, 38, scale])
        encode = lambda v: bytes([17, v >= 0]) + abs(int(decimal.Decimal(v).scaleb(scale))).to_bytes(16, 'little')
    elif isinstance(first, datetime.datetime):
        def encode(v):
            delta = v - DAY0
            return b'\x08' + struct.pack('<iI', delta.days, round((delta.seconds + delta.microseconds / 1e6) * 300))
        info = b'\x6f\x08'
    else:
        null = b'\xff\xff'
        if isinstance(first, bytes):
            info, encode = b'\xa5\x40\x1f', varbinary
        else:
            info, encode = b'\xe7\x40\x1f' + COLLATION, lambda v: varbinary(str(v).encode('utf-16-le'))
    return info, lambda v: null if v is None else encode(v)


def value(data, p):
    # One RPC parameter value from its TYPE_INFO at p; returns (value, next position)
    kind, scale = data[p], 0
    p += 1
    if kind in (0xe7, 0xef, 0xa7, 0xaf, 0xa5, 0xad):  # NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
        size = struct.unpack_from('<H', data, p)[0]
        p += 2 + (5 if kind in (0xe7, 0xef, 0xa7, 0xaf) else 0)
        if size != 0xffff:
            size = struct.unpack_from('<H', data, p)[0]
            if size == 0xffff:
                return None, p + 2
            return text(kind, data[p + 2:p + 2 + size]), p + 2 + size
        # PLP (max): total length, then chunks up to an empty one
        if struct.unpack_from('<Q', data, p)[0] == 2 ** 64 - 1:
            return None, p + 8
        p, raw, size = p + 8, b'', 1
        while size:
            size = struct.unpack_from('<I', data, p)[0]
            raw += data[p + 4:p + 4 + size]
            p += 4 + size
        return text(kind, raw), p
    if kind in (0x63, 0x23, 0x22):  # NTEXT, TEXT, IMAGE
        p += 4 + (0 if kind == 0x22 else 5)
        size = struct.unpack_from('<I', data, p)[0]
        if size == 0xffffffff:
            return None, p + 4
        return text(kind, data[p + 4:p + 4 + size]), p + 4 + size
    if kind in (0x6a, 0x6c):  # DECIMALN, NUMERICN: size, precision, scale
        scale = data[p + 2]
        p += 3
    elif kind == 0x2a:  # DATETIME2N: scale
        scale = data[p]
        p += 1
    elif kind in (0x26, 0x68, 0x6d, 0x6f):  # INTN, BITN, FLTN, DATETIMN: size
        p += 1
    else:
        raise ValueError('Parameter type 0x%02x is not supported.' % kind)
    size = data[p]
    raw = data[p + 1:p + 1 + size]
    p += 1 + size
    if not size:
        return None, p
    if kind in (0x6a, 0x6c):
        number = int.from_bytes(raw[1:], 'little') * (1 if raw[0] else -1)
        return (number / 10 ** scale if scale else number), p
    if kind in (0x26, 0x68):
        return int.from_bytes(raw, 'little', signed=size > 1), p
    if kind == 0x6d:
        return struct.unpack('<d' if size == 8 else '<f', raw)[0], p
    if kind == 0x6f:
        days, ticks = struct.unpack('<iI', raw)
        moment = DAY0 + datetime.timedelta(days=days, milliseconds=round(ticks * 10 / 3))
    else:
        moment = datetime.datetime(1, 1, 1) + datetime.timedelta(days=int.from_bytes(raw[-3:], 'little'), microseconds=int.from_bytes(raw[:-3], 'little') * 10 ** 6 // 10 ** scale)
    return moment.isoformat(' ', 'milliseconds'), p


def text(kind, raw):
    if kind in (0xa5, 0xad, 0x22):
        return raw
    return raw.decode('utf-16-le' if kind in (0xe7, 0xef, 0x63) else 'latin-1')


def split(sql):
    # Statements separated by ';' outside quotes
    statements, current = [], ''
    for part in sql.split(';'):
        current += part + ';'
        if sqlite3.complete_statement(current):
            statements.append(current)
            current = ''
    return [s for s in statements + [current] if s.strip(' \t\r\n;')]


class Session(socketserver.BaseRequestHandler):
    def receive(self, size):
        data = b''
        while len(data) < size:
            chunk = self.request.recv(size - len(data))
            if not chunk:
                raise EOFError
            data += chunk
        return data

    def send(self, data):
        step = self.size - 8
        for i in range(0, max(len(data), 1), step):
            chunk = data[i:i + step]
            self.request.sendall(struct.pack('>BBHHBB', 4, i + step >= len(data), len(chunk) + 8, 0, 1, 0) + chunk)

    def handle(self):
        self.size, self.database, self.home = 4096, None, None
        try:
            while True:
                kind, first, length = struct.unpack('>BBH', self.receive(8)[:4])
                data, status = self.receive(length - 8), first
                while not status & 1:  # up to the packet marked end of message
                    status, length = struct.unpack('>xBH', self.receive(8)[:4])
                    data += self.receive(length - 8)
                if first & 0x18 and self.database != self.home:  # connection reset by the pool
                    self.use(self.home)
                if kind == 0x12:
                    self.send(self.prelogin())
                elif kind == 0x10:
                    self.send(self.login(data))
                elif kind == 0x01:
                    self.send(self.run(data[struct.unpack_from('<I', data)[0]:].decode('utf-16-le'), {}, False))
                elif kind == 0x03:
                    self.send(self.rpc(data))
                elif kind == 0x06:  # attention
                    self.send(done(0x20, 0, 0))
                else:
                    self.send(error('TDS packet type %d is not supported.' % kind) + done(2, 0, 0))
        except (EOFError, OSError):
            pass

    def prelogin(self):
        # VERSION 11.0, ENCRYPTION NOT_SUP, INSTOPT, MARS off
        options = [(0, b'\x0b\0\0\0\0\0'), (1, b'\x02'), (2, b'\0'), (4, b'\0')]
        head, body = b'', b''
        for kind, item in options:
            head += struct.pack('>BHH', kind, 5 * len(options) + 1 + len(body), len(item))
            body += item
        return head + b'\xff' + body

    def login(self, data):
        self.size = struct.unpack_from('<I', data, 8)[0]
        offset, length = struct.unpack_from('<HH', data, 68)
        self.home = data[offset:offset + 2 * length].decode('utf-16-le') or 'master'
        try:
            self.use(self.home)
        except Exception as e:
            return error('Cannot open database "%s" requested by the login. %s' % (self.home, e), 4060) + done(2, 0, 0)
        ack = token(0xad, b'\x01' + struct.pack('>I', 0x74000004) + bvar('sqlserver.py') + b'\x0b\0\0\0')
        collation = token(0xe3, b'\x07\x05' + COLLATION + b'\0')
        return env(1, self.home, 'master') + env(4, str(self.size), '4096') + collation + ack + done(0, 0, 0)

    def use(self, name):
        path = os.path.join(sys.argv[1], name + '.db')
        if name.lower() != 'master' and not os.path.exists(path):
            raise ValueError("Database '%s' does not exist. Make sure that the name is entered correctly." % name)
        self.connection = sqlite3.connect(':memory:' if name.lower() == 'master' else path, detect_types=sqlite3.PARSE_DECLTYPES, isolation_level=None)
        self.database = name

    def rpc(self, data):
        # sp_executesql: statement, declarations, then the named parameters
        p = struct.unpack_from('<I', data)[0]
        length = struct.unpack_from('<H', data, p)[0]
        p += 6 if length == 0xffff else 4 + 2 * length
        values = []
        try:
            while p < len(data):
                length = data[p]
                name = data[p + 1:p + 1 + 2 * length].decode('utf-16-le')
                item, p = value(data, p + 2 + 2 * length)
                values.append((name.lstrip('@'), item))
        except Exception as e:
            return error(str(e)) + done(2, 0, 0, 0xfe)
        return self.run(values[0][1], dict(values[2:]), True)

    def run(self, sql, parameters, rpc):
        out = b''
        for statement in split(sql):
            try:
                out += self.execute(statement, parameters, 0xff if rpc else 0xfd)
            except Exception as e:
                return out + error(str(e)) + done(2, 0, 0, 0xfe if rpc else 0xfd)
        return out + (b'\x79\0\0\0\0' + done(0, 0, 0, 0xfe) if rpc else done(0, 0, 0))

    def execute(self, sql, parameters, kind):
        match = re.match(r'\s*(IF\s+NOT\s+EXISTS\s*\(.*\)\s*)?CREATE\s+DATABASE\s+\[?(\w+)\]?[\s;]*$', sql, re.I | re.S)
        if match:
            path = os.path.join(sys.argv[1], match.group(2) + '.db')
            if os.path.exists(path) and not match.group(1):
                raise ValueError("Database '%s' already exists. Choose a different database name." % match.group(2))
            open(path, 'a').close()
            return done(1, 0, 0, kind)
        match = re.match(r'\s*USE\s+\[?(\w+)\]?[\s;]*$', sql, re.I)
        if match:
            old = self.database
            self.use(match.group(1))
            return env(1, self.database, old) + done(1, 0, 0, kind)
        sql = re.sub(r"\bN'", "'", sql)
        sql = re.sub(r'\bdbo\.', '', sql, flags=re.I)
        sql = re.sub(r'\b(BIG)?INT\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY', 'INTEGER PRIMARY KEY AUTOINCREMENT', sql, flags=re.I)
        sql = re.sub(r'\bSCOPE_IDENTITY\s*\(\s*\)', 'last_insert_rowid()', sql, flags=re.I)
        cursor = self.connection.execute(sql, parameters)
        if cursor.description is None:
            command = {'INSERT': 0xc3, 'DELETE': 0xc4, 'UPDATE': 0xc5}.get(sql.split(None, 1)[0].upper(), 0)
            return done(0x11 if command else 1, command, max(cursor.rowcount, 0), kind)
        rows = cursor.fetchall()
        columns = [column([row[i] for row in rows]) for i in range(len(cursor.description))]
        out = b'\x81' + struct.pack('<H', len(columns))
        for (info, encode), described in zip(columns, cursor.description):
            out += b'\0\0\0\0\x01\0' + info + bvar(described[0][:128])
        for row in rows:
            out += b'\xd1' + b''.join(encode(v) for (info, encode), v in zip(columns, row))
        return out + done(0x11, 0xc1, len(rows), kind)


if __name__ == '__main__':
    os.makedirs(sys.argv[1], exist_ok=True)
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    socketserver.ThreadingTCPServer.daemon_threads = True
    socketserver.ThreadingTCPServer(('127.0.0.1', int(sys.argv[2]) if len(sys.argv) > 2 else 1433), Session).serve_forever()
