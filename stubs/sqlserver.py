"""Stand-in for SQL Server, for the tests and the example; it is not SQL Server.

It speaks as much TDS 7.4 on 127.0.0.1 as System.Data.SqlClient needs here (prelogin without
encryption, login, SQL batches, sp_executesql, transactions) and hands every statement to an
in-memory SQLite database, made from src/schema.sql at start.
Usage: python3 stubs/sqlserver.py PORT [COMMAND ...]: with a command, it sets BD_CONEXION to
itself, runs the command and exits with its code; without one, it serves until stopped.
"""
import datetime, os, re, socketserver, sqlite3, struct, subprocess, sys, threading

db = sqlite3.connect(':memory:', isolation_level=None, check_same_thread=False)
db.create_function('GETDATE', 0, lambda: datetime.datetime.now().strftime('%Y-%m-%d %H:%M:%S'))
lock = threading.Lock()
COLLATION = bytes([9, 4, 0xD0, 0, 0x34])  # SQL_Latin1_General_CP1_CI_AS
TRANSACTION = struct.pack('<q', 1)
STARTS = {'UPDATE', 'DECLARE', 'SET', 'INSERT', 'DELETE', 'SELECT', 'CREATE'}


def b_varchar(text):
    return bytes([len(text)]) + text.encode('utf-16le')


def token(kind, body):
    return bytes([kind]) + struct.pack('<H', len(body)) + body


def envchange(kind, new, old):
    return token(0xE3, bytes([kind]) + new + old)


def done(status, count=0):
    return struct.pack('<BHHQ', 0xFD, status, 0, count)


def statements(sql):
    """Splits a T-SQL batch, whose statements need no semicolons, at the words that start one."""
    starts, first, depth = [], None, 0
    for match in re.finditer(r"'(?:[^']|'')*'|--[^\n]*|[\w@]+|[()]", sql):
        word = match.group().upper()
        depth += (word == '(') - (word == ')')
        if not starts or depth == 0 and word in STARTS and not (word == 'SET' and first == 'UPDATE'):
            starts.append(match.start())
            first = word
    return [sql[a:b] for a, b in zip(starts, starts[1:] + [len(sql)])]


def run(sql, variables):
    """Runs each statement on SQLite; local variables live in the parameters."""
    results = []
    for statement in statements(sql):
        statement = re.sub(r"CONVERT\s*\(\s*VARCHAR\s*,(.*?),\s*103\s*\)", r"strftime('%d/%m/%Y',\1)", statement, flags=re.I | re.S)
        statement = re.sub(r"\bISNULL\s*\(", "IFNULL(", statement, flags=re.I)
        words = statement.split()
        if words[0].upper() == 'DECLARE':
            variables[words[1][1:]] = None
        elif words[0].upper() == 'SET':
            name, expression = re.match(r"\s*SET\s+@(\w+)\s*=(.*)", statement, re.I | re.S).groups()
            variables[name] = db.execute('SELECT ' + expression, variables).fetchone()[0]
        else:
            cursor = db.execute(statement, variables)
            rows = cursor.fetchall()
            results.append((cursor.description and [c[0] for c in cursor.description], rows, len(rows) if cursor.description else max(cursor.rowcount, 0)))
    return results


def table(columns, rows):
    """COLMETADATA and ROW tokens, each column typed from its values: bigint or nvarchar."""
    integers = [all(isinstance(row[i], int) for row in rows if row[i] is not None) and any(row[i] is not None for row in rows) for i in range(len(columns))]
    out = struct.pack('<BH', 0x81, len(columns))
    for name, integer in zip(columns, integers):
        out += struct.pack('<IH', 0, 1) + (b'\x26\x08' if integer else b'\xe7\x40\x1f' + COLLATION) + b_varchar(name)
    for row in rows:
        out += b'\xd1'
        for value, integer in zip(row, integers):
            if integer:
                out += b'\x00' if value is None else b'\x08' + struct.pack('<q', value)
            elif value is None:
                out += b'\xff\xff'
            else:
                text = str(value).encode('utf-16le')
                out += struct.pack('<H', len(text)) + text
    return out


def execute(sql, variables):
    results = run(sql, variables)
    out = b''
    for number, (columns, rows, count) in enumerate(results, 1):
        out += (table(columns, rows) if columns else b'') + done(0x10 | (number < len(results)), count)
    return out or done(0)


def rpc(data):
    """sp_executesql (ProcID 10): the statement, its declarations, then nvarchar and int values."""
    position, values = 6, []
    while position < len(data):
        length = data[position]
        name = data[position + 1:position + 1 + 2 * length].decode('utf-16le')
        position += 2 + 2 * length
        kind = data[position]
        if kind == 0x26:
            size = data[position + 2]
            value = int.from_bytes(data[position + 3:position + 3 + size], 'little', signed=True) if size else None
            position += 3 + size
        elif kind == 0xE7:
            size = struct.unpack_from('<H', data, position + 8)[0]
            value = None if size == 0xFFFF else data[position + 10:position + 10 + size].decode('utf-16le')
            position += 10 + size % 0xFFFF
        else:
            raise sqlite3.NotSupportedError('parameter type 0x%02X is not served by the stand-in' % kind)
        values.append((name[1:], value))
    return execute(values[0][1], dict(values[2:]))


def transaction(data):
    request = struct.unpack_from('<H', data)[0]
    if request == 5:
        db.execute('BEGIN')
        return envchange(8, b'\x08' + TRANSACTION, b'\x00') + done(0)
    db.execute('COMMIT' if request == 7 else 'ROLLBACK')
    return envchange(9 if request == 7 else 10, b'\x00', b'\x08' + TRANSACTION) + done(0)


PRELOGIN = bytes([0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 0xFF, 16, 0, 0, 0, 0, 0, 2])  # version; encryption not supported
LOGIN = (envchange(7, b'\x05' + COLLATION, b'\x00')
         + token(0xAD, b'\x01\x74\x00\x00\x04' + b_varchar('stand-in') + bytes([16, 0, 0, 0])) + done(0))
REQUESTS = {1: lambda data: execute(data.decode('utf-16le'), {}), 3: rpc, 14: transaction}


class Connection(socketserver.BaseRequestHandler):
    def receive(self, size):
        data = b''
        while len(data) < size:
            chunk = self.request.recv(size - len(data))
            if not chunk:
                raise EOFError
            data += chunk
        return data

    def handle(self):
        try:
            while True:
                data, status = b'', 0
                while not status & 1:
                    kind, status, length = struct.unpack('>BBH', self.receive(8)[:4])
                    data += self.receive(length - 8)
                if kind == 0x12:
                    reply = PRELOGIN
                elif kind == 0x10:
                    reply = LOGIN
                else:
                    with lock:
                        try:
                            reply = REQUESTS[kind](data[struct.unpack_from('<I', data)[0]:])
                        except sqlite3.Error as error:
                            message = str(error)
                            reply = token(0xAA, struct.pack('<iBBH', 50000, 1, 16, len(message)) + message.encode('utf-16le')
                                          + b_varchar('') + b_varchar('') + struct.pack('<i', 1)) + done(2)
                for start in range(0, len(reply), 4000):
                    chunk = reply[start:start + 4000]
                    self.request.sendall(struct.pack('>BBHHBB', 4, start + 4000 >= len(reply), len(chunk) + 8, 0, 1, 0) + chunk)
        except EOFError:
            pass


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = allow_reuse_address = True


with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), '..', 'src', 'schema.sql')) as schema:
    run(schema.read(), {})
server = Server(('127.0.0.1', int(sys.argv[1])), Connection)
if len(sys.argv) > 2:
    threading.Thread(target=server.serve_forever, daemon=True).start()
    os.environ['BD_CONEXION'] = 'Data Source=127.0.0.1,%s;User ID=sa;Password=sa;Encrypt=false' % sys.argv[1]
    sys.exit(subprocess.call(sys.argv[2:]))
server.serve_forever()
