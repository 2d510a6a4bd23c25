#!/usr/bin/python3
"""SQL Server stand-in: a TDS 7.4 listener on 127.0.0.1 (port TDS_PORT, default 1433; no encryption) that hands every
SQL batch, parameterized statement (sp_executesql) and stored-procedure call (RPC) on to PostgreSQL through psycopg2,
and sends back rows, row counts, RETURN values and errors as TDS tokens. The login's user name and password are
PostgreSQL's; PGHOST and PGPORT say where PostgreSQL runs, Initial Catalog names the database (default master). A
stored procedure is a PostgreSQL function: an integer result is its RETURN value, a set or row result comes back as
rows. T-SQL session options (SET <option> ON|OFF) are kept by the stand-in itself; other SET statements go to
PostgreSQL. start.sh starts it."""
import datetime, os, re, socketserver, struct, sys
import psycopg2
from psycopg2.extensions import quote_ident

COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])  # Latin1_General, code page 1252
DONE, DONEPROC, DONEINPROC = 0xFD, 0xFE, 0xFF
DONE_ERROR, DONE_COUNT, DONE_ATTN = 0x02, 0x10, 0x20
SQLSTATE_NUMBERS = {'42P01': 208, '42703': 207, '42601': 102, '23505': 2627, '42883': 2812}


def b_varchar(s):
    return bytes([len(s)]) + s.encode('utf-16-le')


def token(tok, body):
    return bytes([tok]) + struct.pack('<H', len(body)) + body


def envchange(kind, new, old):
    return token(0xE3, bytes([kind]) + new + old)


def done(tok=DONE, status=0, curcmd=0, count=0):
    return struct.pack('<BHHQ', tok, status, curcmd, count)


def error(number, message, cls=16):
    return token(0xAA, struct.pack('<iBBH', number, 1, cls, len(message)) + message.encode('utf-16-le')
                 + b_varchar('127.0.0.1') + b_varchar('') + struct.pack('<i', 1))


def plp(data):
    return struct.pack('<QI', len(data), len(data)) + data + b'\0\0\0\0' if data else struct.pack('<QI', 0, 0)


def column(desc, values):
    """TYPE_INFO for one result column, the encoder of its values and its NULL."""
    oid, present = desc.type_code, [v for v in values if v is not None]
    if oid in (21, 23, 20):
        n = {21: 2, 23: 4, 20: 8}[oid]
        return bytes([0x26, n]), lambda v: bytes([n]) + v.to_bytes(n, 'little', signed=True), b'\0'
    if oid == 16:
        return bytes([0x68, 1]), lambda v: bytes([1, v]), b'\0'
    if oid in (700, 701):
        return bytes([0x6D, 8]), lambda v: b'\x08' + struct.pack('<d', v), b'\0'
    if oid == 1700:
        scale = desc.scale if desc.scale is not None else min(38, max([-v.as_tuple().exponent for v in present] + [0]))
        def dec(v):
            n = int(v.scaleb(scale).to_integral_value())
            return bytes([17, n >= 0]) + abs(n).to_bytes(16, 'little')
        return bytes([0x6A, 17, 38, scale]), dec, b'\0'
    if oid == 1082:
        return b'\x28', lambda v: b'\x03' + (v - datetime.date(1, 1, 1)).days.to_bytes(3, 'little'), b'\0'
    if oid in (1114, 1184):
        def dt(v):
            v = v.astimezone().replace(tzinfo=None) if v.tzinfo else v
            ticks = round((v - v.replace(hour=0, minute=0, second=0, microsecond=0)).total_seconds() * 300)
            return b'\x08' + struct.pack('<iI', (v.date() - datetime.date(1900, 1, 1)).days, ticks)
        return bytes([0x6F, 8]), dt, b'\0'
    binary = oid == 17
    big = any(len(v if binary else str(v)) > (8000 if binary else 4000) for v in present)
    def data(v):
        raw = bytes(v) if binary else str(v).encode('utf-16-le')
        return plp(raw) if big else struct.pack('<H', len(raw)) + raw
    info = (b'\xA5' if binary else b'\xE7') + (b'\xff\xff' if big else struct.pack('<H', 8000)) + (b'' if binary else COLLATION)
    return info, data, b'\xff' * (8 if big else 2)


def result_set(description, rows):
    cols = [column(d, [r[i] for r in rows]) for i, d in enumerate(description)]
    out = b'\x81' + struct.pack('<H', len(cols))
    for d, (info, _, _) in zip(description, cols):
        out += struct.pack('<IH', 0, 1) + info + b_varchar(d.name)
    for r in rows:
        out += b'\xD1' + b''.join(null if v is None else encode(v) for (_, encode, null), v in zip(cols, r))
    return out


def read_value(data, pos):
    """Reads one RPC parameter's TYPE_INFO and value; returns (value, next position)."""
    kind = data[pos]
    if kind in (0xE7, 0xA7, 0xA5):  # NVARCHAR, VARCHAR, VARBINARY
        maxlen = struct.unpack_from('<H', data, pos + 1)[0]
        pos += 3 + (5 if kind != 0xA5 else 0)
        if maxlen == 0xFFFF:
            total = struct.unpack_from('<Q', data, pos)[0]
            pos, raw = pos + 8, b''
            if total == 0xFFFFFFFFFFFFFFFF:
                return None, pos
            while True:
                n = struct.unpack_from('<I', data, pos)[0]
                raw, pos = raw + data[pos + 4:pos + 4 + n], pos + 4 + n
                if n == 0:
                    break
        else:
            n = struct.unpack_from('<H', data, pos)[0]
            if n == 0xFFFF:
                return None, pos + 2
            raw, pos = data[pos + 2:pos + 2 + n], pos + 2 + n
        return (raw.decode('utf-16-le') if kind == 0xE7 else raw.decode('cp1252') if kind == 0xA7 else raw), pos
    if kind in (0x26, 0x68):  # INTN, BITN
        n = data[pos + 2]
        return (int.from_bytes(data[pos + 3:pos + 3 + n], 'little', signed=kind == 0x26) if n else None), pos + 3 + n
    raise ValueError('parameter type 0x%02X is not handled by the SQL Server stand-in' % kind)


class Session(socketserver.StreamRequestHandler):
    def setup(self):
        super().setup()
        self.db, self.options, self.tran = None, {}, 0

    def receive(self):
        kind, first_status, data = None, None, b''
        while True:
            header = self.rfile.read(8)
            if len(header) < 8:
                return None, 0, b''
            kind, status, length = header[0], header[1], struct.unpack('>H', header[2:4])[0]
            first_status = status if first_status is None else first_status
            data += self.rfile.read(length - 8)
            if status & 1:
                return kind, first_status, data

    def send(self, payload, kind=4, size=4096 - 8):
        chunks = [payload[i:i + size] for i in range(0, len(payload), size)] or [b'']
        for i, chunk in enumerate(chunks):
            last = i == len(chunks) - 1
            self.wfile.write(struct.pack('>BBHHBB', kind, last, len(chunk) + 8, 0, (i + 1) % 256, 0) + chunk)

    def handle(self):
        try:
            while True:
                kind, status, data = self.receive()
                if kind is None:
                    return
                if kind == 0x12:
                    self.send(self.prelogin())
                elif kind == 0x10:
                    reply = self.login(data)
                    self.send(reply)
                    if self.db is None:
                        return
                else:
                    reply = b''
                    if status & 0x18:  # RESETCONNECTION: the pool hands the connection to a new user
                        self.end_transaction(False)
                        self.options = {}
                        reply = envchange(18, b'\0', b'\0')
                    body = data[struct.unpack_from('<I', data)[0]:] if kind in (1, 3, 0x0E) else data
                    handler = {1: self.batch, 3: self.rpc, 0x0E: self.transaction}.get(kind)
                    self.send(reply + (handler(body) if handler else done(status=DONE_ATTN)))
        except (ConnectionError, OSError):
            pass
        finally:
            if self.db is not None:
                self.db.close()

    def prelogin(self):
        options = [(0, bytes([11, 0, 0, 0, 0, 0])), (1, b'\x02'), (2, b'\x00'), (4, b'\x00')]  # encryption: not supported
        offset, head, body = 5 * len(options) + 1, b'', b''
        for tok, value in options:
            head += struct.pack('>BHH', tok, offset + len(body), len(value))
            body += value
        return head + b'\xff' + body

    def login(self, data):
        def field(pos):
            off, n = struct.unpack_from('<HH', data, pos)
            return data[off:off + 2 * n]
        user = field(40).decode('utf-16-le')
        password = bytes((((b ^ 0xA5) << 4) & 0xF0) | ((b ^ 0xA5) >> 4) for b in field(44)).decode('utf-16-le')
        database = field(68).decode('utf-16-le') or 'master'
        try:
            self.db = psycopg2.connect(user=user, password=password, dbname=database)
            self.db.autocommit = True
        except psycopg2.Error as e:
            print('login of %r failed: %s' % (user, e), file=sys.stderr)
            return error(18456, "Login failed for user '%s'." % user, 14) + done(status=DONE_ERROR)
        ack = b'\x01' + bytes([0x74, 0, 0, 4]) + b_varchar('TDS stand-in') + bytes([11, 0, 0, 0])
        return (envchange(1, b_varchar(database), b_varchar('')) + envchange(7, b'\x05' + COLLATION, b'\0')
                + envchange(4, b_varchar('4096'), b_varchar('4096')) + token(0xAD, ack) + done())

    def execute(self, sql, params=None):
        """Runs one statement; inside a transaction a failed statement is undone alone, as on SQL Server."""
        cur = self.db.cursor()
        try:
            if self.tran:
                cur.execute('SAVEPOINT tds_statement')
            cur.execute(sql, params)
            rows = cur.fetchall() if cur.description else None
            result = cur.description, rows, cur.rowcount
            if self.tran:
                cur.execute('RELEASE SAVEPOINT tds_statement')
            return result
        except psycopg2.Error:
            if self.tran:
                cur.execute('ROLLBACK TO SAVEPOINT tds_statement')
            raise
        finally:
            cur.close()

    def failure(self, e, tok):
        message = getattr(getattr(e, 'diag', None), 'message_primary', None) or str(e).strip()
        return error(SQLSTATE_NUMBERS.get(getattr(e, 'pgcode', None), 50000), message) + done(tok, DONE_ERROR)

    def batch(self, body):
        sql = body.decode('utf-16-le')
        option = re.fullmatch(r'\s*SET\s+(\w+(?:\s*,\s*\w+)*)\s+(ON|OFF)\s*;?\s*', sql, re.I)
        if option:
            for name in re.split(r'\s*,\s*', option.group(1)):
                self.options[name.upper()] = option.group(2).upper() == 'ON'
            return done()
        try:
            description, rows, count = self.execute(sql)
        except psycopg2.Error as e:
            return self.failure(e, DONE)
        counted = 0 if self.options.get('NOCOUNT') or count < 0 else DONE_COUNT
        if description:
            return result_set(description, rows) + done(DONE, counted, 0xC1, count)
        return done(DONE, counted, 0xC3, max(count, 0))

    def rpc(self, body):
        try:
            n = struct.unpack_from('<H', body)[0]
            if n == 0xFFFF and body[2] != 10:
                raise ValueError('system procedure %d is not handled by the SQL Server stand-in' % body[2])
            name, pos, params = (body[2:2 + 2 * n].decode('utf-16-le'), 4 + 2 * n, []) if n != 0xFFFF else ('sp_executesql', 6, [])
            while pos < len(body) and body[pos] not in (0x80, 0xFE, 0xFF):
                pname = body[pos + 1:pos + 1 + 2 * body[pos]].decode('utf-16-le')
                value, pos = read_value(body, pos + 2 + 2 * body[pos])
                params.append((pname.lstrip('@').lower(), value))
            if name == 'sp_executesql':  # the statement, its parameter list, then the values by @name
                values = dict(params[2:])
                sql = re.sub(r'@(\w+)', lambda m: '%%(%s)s' % m.group(1).lower() if m.group(1).lower() in values else m.group(0),
                             params[0][1].replace('%', '%%'))
                description, rows, count = self.execute(sql, values)
                counted = 0 if self.options.get('NOCOUNT') or count < 0 else DONE_COUNT
                out = (result_set(description, rows) if description else b'') + done(DONEINPROC, counted, 0xC1 if description else 0xC3, max(count, 0))
                return out + b'\x79' + struct.pack('<i', 0) + done(DONEPROC)
            found = self.execute('SELECT p.oid::regproc::text, p.proretset, format_type(p.prorettype, NULL) '
                                 'FROM pg_proc p WHERE p.oid = to_regproc(%s)', (name,))[1]
            if not found:
                return error(2812, "Could not find stored procedure '%s'." % name) + done(DONEPROC, DONE_ERROR)
            proc, returns_set, returns = found[0]
            args = ', '.join(quote_ident(p, self.db) + ' => %s' if p else '%s' for p, _ in params)
            values = [v for _, v in params]
            if not returns_set and returns in ('integer', 'smallint', 'bigint', 'void'):
                value = self.execute('SELECT %s(%s)' % (proc, args), values)[1][0][0]
                status, out = (value or 0) if returns != 'void' else 0, b''
            else:
                description, rows, count = self.execute('SELECT * FROM %s(%s)' % (proc, args), values)
                status, out = 0, result_set(description, rows) + done(DONEINPROC, DONE_COUNT, 0xC1, count)
        except psycopg2.Error as e:
            return self.failure(e, DONEPROC)
        except ValueError as e:
            return error(50000, str(e)) + done(DONEPROC, DONE_ERROR)
        return out + b'\x79' + struct.pack('<i', status) + done(DONEPROC)

    def end_transaction(self, commit):
        if self.tran:
            self.db.commit() if commit else self.db.rollback()
            self.db.set_session(isolation_level='DEFAULT', autocommit=True)
            old, self.tran = self.tran, 0
            return struct.pack('<Bq', 8, old)
        return b'\0'

    def transaction(self, body):
        request = struct.unpack_from('<H', body)[0]
        if request == 5:  # TM_BEGIN_XACT with its isolation level
            levels = {1: 'READ UNCOMMITTED', 2: 'READ COMMITTED', 3: 'REPEATABLE READ', 4: 'SERIALIZABLE', 5: 'REPEATABLE READ'}
            self.db.set_session(isolation_level=levels.get(body[2], 'DEFAULT'), autocommit=False)
            self.tran = int.from_bytes(os.urandom(7), 'little') + 1
            return envchange(8, struct.pack('<Bq', 8, self.tran), b'\0') + done()
        if request in (7, 8):  # TM_COMMIT_XACT, TM_ROLLBACK_XACT
            try:
                return envchange(request + 2, b'\0', self.end_transaction(request == 7)) + done()
            except psycopg2.Error as e:
                return self.failure(e, DONE)
        return error(50000, 'transaction request %d is not handled by the SQL Server stand-in' % request) + done(status=DONE_ERROR)


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = daemon_threads = True


if __name__ == '__main__':
    with Server(('127.0.0.1', int(os.environ.get('TDS_PORT', '1433'))), Session) as server:
        server.serve_forever()
