#!/usr/bin/env python3
"""Stand-in for SQL Server, which can't be had here: a small TDS 7.4 server on 127.0.0.1:PORT for
LorneZa.SQLDataServices, reached through Mono's SqlClient with Encrypt=false.

It answers PRELOGIN with encryption not supported, accepts any LOGIN7 with a LOGINACK for TDS 7.4
and runs each RPC request (a stored procedure call) for real: procedure NAME is the SQL in the file
PROCS/NAME.sql, run statement by statement on the SQLite database file DB, with the call's
parameters bound by name (@Name). The rows of its last SELECT come back as the result set and the
return status is 0; an unknown procedure gets SQL Server's error 2812. Parameters and columns are
integers, floats, strings of up to 4000 characters, or NULL.

Usage: python3 tds_server.py PORT PROCS DB
"""
import os
import socketserver
import sqlite3
import struct
import sys

PORT, PROCS, DB = int(sys.argv[1]), sys.argv[2], sys.argv[3]
INTN, FLTN, BITN, NVARCHAR, VARCHAR = 0x26, 0x6D, 0x68, 0xE7, 0xA7
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])  # Latin1_General_CI_AS


def b_varchar(text):
    return bytes([len(text)]) + text.encode('utf-16-le')


def token(kind, body):
    return bytes([kind]) + struct.pack('<H', len(body)) + body


def done(kind, status, count=0):
    return struct.pack('<BHHQ', kind, status, 0, count)


def error(number, state, message, proc):
    return token(0xAA, struct.pack('<iBBH', number, state, 16, len(message)) + message.encode('utf-16-le')
                 + b_varchar('tds_server') + b_varchar(proc) + struct.pack('<i', 1))


def prelogin():
    # VERSION, ENCRYPTION (2: not supported), INSTOPT, MARS (off), then the terminator.
    options = [(0, bytes([16, 0, 0, 0, 0, 0])), (1, b'\x02'), (2, b'\x00'), (4, b'\x00')]
    head, body = b'', b''
    for kind, value in options:
        head += struct.pack('>BHH', kind, 5 * len(options) + 1 + len(body), len(value))
        body += value
    return head + b'\xff' + body


LOGIN = (token(0xE3, b'\x01' + b_varchar('master') + b_varchar('master'))   # database
         + token(0xE3, b'\x07\x05' + COLLATION + b'\x00')                     # collation
         + token(0xAD, b'\x01' + bytes([0x74, 0, 0, 4]) + b_varchar('tds_server') + bytes([16, 0, 0, 0]))
         + done(0xFD, 0))


def result_set(columns, rows):
    """COLMETADATA and ROW tokens; a column is INTN, FLTN or NVARCHAR after the values it holds."""
    kinds = []
    for i in range(len(columns)):
        values = [row[i] for row in rows if row[i] is not None]
        if values and all(isinstance(v, int) for v in values):
            kinds.append(INTN)
        elif values and all(isinstance(v, (int, float)) for v in values):
            kinds.append(FLTN)
        else:
            kinds.append(NVARCHAR)
    data = struct.pack('<BH', 0x81, len(columns))
    for name, kind in zip(columns, kinds):
        info = bytes([kind]) + (struct.pack('<H', 8000) + COLLATION if kind == NVARCHAR else b'\x08')
        data += struct.pack('<IH', 0, 1) + info + b_varchar(name)
    for row in rows:
        data += b'\xd1'
        for value, kind in zip(row, kinds):
            if value is None:
                data += b'\xff\xff' if kind == NVARCHAR else b'\x00'
            elif kind == NVARCHAR:
                raw = str(value).encode('utf-16-le')
                data += struct.pack('<H', len(raw)) + raw
            else:
                data += b'\x08' + struct.pack('<q' if kind == INTN else '<d', value)
    return data


class Reader:
    def __init__(self, data):
        self.data, self.pos = data, 0

    def take(self, size):
        self.pos += size
        return self.data[self.pos - size:self.pos]

    def unpack(self, fmt):
        return struct.unpack(fmt, self.take(struct.calcsize(fmt)))[0]

    def value(self):
        """A parameter's TYPE_INFO and value."""
        kind = self.unpack('B')
        if kind in (INTN, FLTN, BITN):
            self.take(1)
            raw = self.take(self.unpack('B'))
            if not raw:
                return None
            if kind == FLTN:
                return struct.unpack('<d' if len(raw) == 8 else '<f', raw)[0]
            return int.from_bytes(raw, 'little', signed=kind == INTN and len(raw) > 1)
        if kind in (NVARCHAR, VARCHAR):
            maxlen = self.unpack('<H')
            self.take(5)
            if maxlen == 0xFFFF:  # PLP: the total length, then chunks up to an empty one
                if self.unpack('<Q') == 0xFFFFFFFFFFFFFFFF:
                    return None
                raw = b''
                while size := self.unpack('<I'):
                    raw += self.take(size)
            else:
                size = self.unpack('<H')
                if size == 0xFFFF:
                    return None
                raw = self.take(size)
            return raw.decode('utf-16-le' if kind == NVARCHAR else 'cp1252')
        raise ValueError(f'parameter type 0x{kind:02X} is not supported')


class Handler(socketserver.BaseRequestHandler):
    def handle(self):
        self.db = sqlite3.connect(DB, isolation_level=None)
        packet_id = 0
        while (message := self.receive()) is not None:
            kind, data = message
            if kind == 0x12:
                reply = prelogin()
            elif kind == 0x10:
                reply = LOGIN
            elif kind == 0x03:
                reply = self.rpc(Reader(data))
            elif kind == 0x06:
                reply = done(0xFD, 0x20)  # attention acknowledged
            else:
                reply = error(50000, 1, 'Only stored procedure calls are served.', '') + done(0xFD, 2)
            for start in range(0, len(reply), 4088):
                chunk = reply[start:start + 4088]
                last = start + 4088 >= len(reply)
                packet_id = (packet_id + 1) % 256
                self.request.sendall(struct.pack('>BBHHBB', 4, last, len(chunk) + 8, 0, packet_id, 0) + chunk)

    def read(self, size):
        data = b''
        while len(data) < size:
            chunk = self.request.recv(size - len(data))
            if not chunk:
                return None
            data += chunk
        return data

    def receive(self):
        """The type and data of the next message, joined from its packets; None once closed."""
        data = b''
        while (header := self.read(8)) is not None:
            kind, status, length = struct.unpack('>BBH', header[:4])
            body = self.read(length - 8)
            if body is None:
                return None
            data += body
            if status & 1:
                return kind, data
        return None

    def rpc(self, reader):
        reader.take(reader.unpack('<I') - 4)  # ALL_HEADERS
        size = reader.unpack('<H')
        name = reader.take(2 * size).decode('utf-16-le') if size != 0xFFFF else str(reader.unpack('<H'))
        reader.take(2)  # option flags
        params = {}
        while reader.pos < len(reader.data):
            param = reader.take(2 * reader.unpack('B')).decode('utf-16-le')
            reader.take(1)  # status flags
            params[param.lstrip('@')] = reader.value()
        path = os.path.join(PROCS, name + '.sql')
        if not os.path.isfile(path):
            return error(2812, 62, f"Could not find stored procedure '{name}'.", name) + done(0xFD, 2)
        columns, rows, count, statement = None, [], 0, ''
        try:
            with open(path) as file:
                pieces = file.read().split(';')
            for piece in pieces:
                statement += piece + ';'
                if not sqlite3.complete_statement(statement):
                    continue
                cursor = self.db.execute(statement, params)
                statement = ''
                if cursor.description:
                    columns, rows = [d[0] for d in cursor.description], cursor.fetchall()
                    count = len(rows)
                elif cursor.rowcount >= 0:
                    count = cursor.rowcount
        except sqlite3.Error as exc:
            return error(50000, 1, str(exc), name) + done(0xFD, 2)
        reply = result_set(columns, rows) if columns else b''
        return reply + done(0xFF, 0x11, count) + struct.pack('<Bi', 0x79, 0) + done(0xFE, 0)


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


Server(('127.0.0.1', PORT), Handler).serve_forever()
