// Part of the SQL Server stand-in: one client connection, read as TDS messages and answered with
// TDS tokens, each statement run on the PostgreSQL connection that the login opened.
using System.Net.Sockets;
using System.Text;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn;

class Session(TcpClient client)
{
    const int PacketSize = 4096;
    static readonly Encoding Ansi = Encoding.GetEncoding(1252);
    /// <summary>
    /// Every transaction this session begins is reported with this same descriptor, 1, whereas SQL
    /// Server gives each transaction its own.
    /// </summary>
    static readonly byte[] TransactionId = BitConverter.GetBytes(1L);

    readonly NetworkStream net = client.GetStream();
    NpgsqlConnection pg;

    public void Run()
    {
        try
        {
            while (ReadMessage(out byte type, out byte[] data))
            {
                var reply = new Tokens();
                switch (type)
                {
                    case 0x12: Send(PreLogin()); continue;
                    case 0x10: if (!Login(data, reply)) { Send(reply.ToArray()); return; } break;
                    case 0x01: Batch(data, reply); break;
                    case 0x03: Rpc(data, reply); break;
                    case 0x0E: TransactionManager(data, reply); break;
                    // An attention is answered at once with a DONE marked as acknowledging it;
                    // since each request has already run to completion by then, nothing is
                    // cancelled, unlike SQL Server, which stops the running request.
                    case 0x06: reply.Done(0xFD, 0x20, 0); break;
                    default: return;
                }
                Send(reply.ToArray());
            }
        }
        catch (IOException) { }
        finally { pg?.Dispose(); client.Dispose(); }
    }

    bool ReadMessage(out byte type, out byte[] data)
    {
        var body = new MemoryStream();
        var header = new byte[8];
        type = 0;
        while (true)
        {
            if (!ReadExactly(header)) { data = null; return false; }
            type = header[0];
            var chunk = new byte[(header[2] << 8 | header[3]) - 8];
            if (!ReadExactly(chunk)) { data = null; return false; }
            body.Write(chunk);
            if ((header[1] & 0x01) != 0) { data = body.ToArray(); return true; }
        }
    }

    bool ReadExactly(byte[] buffer)
    {
        try { net.ReadExactly(buffer); return true; }
        catch (EndOfStreamException) { return false; }
    }

    void Send(byte[] payload)
    {
        byte id = 1;
        for (int at = 0; at == 0 || at < payload.Length; at += PacketSize - 8)
        {
            int n = Math.Min(PacketSize - 8, payload.Length - at);
            bool last = at + n >= payload.Length;
            var packet = new byte[n + 8];
            packet[0] = 0x04;
            packet[1] = (byte)(last ? 1 : 0);
            packet[2] = (byte)((n + 8) >> 8);
            packet[3] = (byte)(n + 8);
            packet[6] = id++;
            Array.Copy(payload, at, packet, 8, n);
            net.Write(packet);
            if (last) break;
        }
    }

    static byte[] PreLogin()
    {
        // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS; offsets and lengths big-endian
        byte[][] options = [[0x0B, 0x00, 0x0B, 0xB8, 0, 0], [0x02], [0x00], [], [0x00]];
        var head = new List<byte>();
        var body = new List<byte>();
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            head.AddRange([(byte)i, (byte)(offset >> 8), (byte)offset, 0, (byte)options[i].Length]);
            body.AddRange(options[i]);
            offset += options[i].Length;
        }
        head.Add(0xFF);
        return [.. head, .. body];
    }

    bool Login(byte[] d, Tokens reply)
    {
        string Field(int at, bool password = false)
        {
            int offset = BitConverter.ToUInt16(d, at), length = BitConverter.ToUInt16(d, at + 2) * 2;
            var bytes = d.AsSpan(offset, length).ToArray();
            if (password)
                for (int i = 0; i < bytes.Length; i++) { int b = bytes[i] ^ 0xA5; bytes[i] = (byte)((b << 4 | b >> 4) & 0xFF); }
            return Encoding.Unicode.GetString(bytes);
        }
        string user = Field(40), database = Field(68);
        var settings = new NpgsqlConnectionStringBuilder
        {
            Host = "127.0.0.1",
            Port = int.Parse(Environment.GetEnvironmentVariable("PGPORT") ?? "5432"),
            Database = database, Username = user, Password = Field(44, true), Pooling = false,
        };
        try
        {
            pg = new NpgsqlConnection(settings.ConnectionString);
            pg.Open();
        }
        catch (Exception ex)
        {
            reply.Error(18456, 14, $"Login failed for user '{user}'. {ex.Message}");
            reply.Done(0xFD, 0x02, 0);
            return false;
        }
        reply.EnvChange(1, Tokens.BVarchar(database), Tokens.BVarchar(""));
        reply.EnvChange(7, [5, .. Tokens.Collation], [0]);
        reply.EnvChange(4, Tokens.BVarchar(PacketSize.ToString()), Tokens.BVarchar(PacketSize.ToString()));
        var ack = new Tokens();
        ack.W.Write((byte)1);
        ack.W.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        ack.W.Write(Tokens.BVarchar("Microsoft SQL Server"));
        ack.W.Write(new byte[] { 11, 0, 0x0B, 0xB8 });
        reply.Token(0xAD, ack.ToArray());
        reply.Done(0xFD, 0, 0);
        return true;
    }

    static int SkipHeaders(byte[] d) => BitConverter.ToInt32(d, 0);

    void Batch(byte[] d, Tokens reply)
    {
        int at = SkipHeaders(d);
        Execute(TSql.ToPostgres(Encoding.Unicode.GetString(d, at, d.Length - at)), [], reply, false);
    }

    void Rpc(byte[] d, Tokens reply)
    {
        var r = new BinaryReader(new MemoryStream(d));
        r.BaseStream.Position = SkipHeaders(d);
        int nameLength = r.ReadUInt16();
        // Of the numbered procedures only 10, sp_executesql, is known; any other number becomes
        // "?", so calls such as sp_prepare, which SQL Server accepts, fail here.
        string proc = nameLength == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?")
                                           : Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2));
        r.ReadUInt16();
        var parameters = new List<NpgsqlParameter>();
        while (r.BaseStream.Position < d.Length)
        {
            string name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart('@');
            r.ReadByte();
            var (value, type) = ReadValue(r);
            parameters.Add(new NpgsqlParameter(name, type) { Value = value ?? DBNull.Value });
        }
        string sql;
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            sql = TSql.ToPostgres((string)parameters[0].Value);
            parameters.RemoveRange(0, Math.Min(2, parameters.Count));
        }
        else
        {
            proc = proc.Replace("[", "").Replace("]", "");
            // A named procedure runs as a PostgreSQL function call with named arguments.
            sql = $"SELECT * FROM {proc}({string.Join(", ", parameters.Select(p => $"{p.ParameterName} => @{p.ParameterName}"))})";
        }
        Execute(sql, parameters, reply, true);
    }

    // One RPC parameter: its TYPE_INFO, then its value, in the types that SqlClient sends.
    static (object, NpgsqlDbType) ReadValue(BinaryReader r)
    {
        byte type = r.ReadByte();
        switch (type)
        {
            case 0x26: case 0x6D: case 0x6E: case 0x6F: case 0x68:
            {
                r.ReadByte();
                int n = r.ReadByte();
                return type switch
                {
                    0x26 => (n == 0 ? null : n switch { 1 => (object)(int)r.ReadByte(), 2 => (int)r.ReadInt16(), 4 => r.ReadInt32(), _ => r.ReadInt64() },
                             n == 8 ? NpgsqlDbType.Bigint : NpgsqlDbType.Integer),
                    0x6D => (n == 0 ? null : n == 4 ? (double)r.ReadSingle() : r.ReadDouble(), NpgsqlDbType.Double),
                    0x6E => (n == 0 ? null : n == 4 ? r.ReadInt32() / 10000m : ((long)r.ReadInt32() << 32 | r.ReadUInt32()) / 10000m, NpgsqlDbType.Numeric),
                    0x6F => (n == 0 ? null : n == 4
                                ? new DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                                : new DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3)),
                             NpgsqlDbType.Timestamp),
                    _ => (n == 0 ? null : r.ReadByte() != 0, NpgsqlDbType.Boolean),
                };
            }
            case 0xA7: case 0xAF: case 0xE7: case 0xEF:
            {
                int max = r.ReadUInt16();
                r.ReadBytes(5);
                byte[] bytes;
                if (max == 0xFFFF)
                {
                    ulong total = r.ReadUInt64();
                    if (total == ulong.MaxValue) return (null, NpgsqlDbType.Text);
                    var all = new MemoryStream();
                    for (int n = r.ReadInt32(); n > 0; n = r.ReadInt32()) all.Write(r.ReadBytes(n));
                    bytes = all.ToArray();
                }
                else
                {
                    int n = r.ReadUInt16();
                    if (n == 0xFFFF) return (null, NpgsqlDbType.Text);
                    bytes = r.ReadBytes(n);
                }
                return (type >= 0xE7 ? Encoding.Unicode.GetString(bytes) : Ansi.GetString(bytes), NpgsqlDbType.Text);
            }
            case 0x23: case 0x63:
            {
                r.ReadInt32();
                r.ReadBytes(5);
                int n = r.ReadInt32();
                if (n < 0) return (null, NpgsqlDbType.Text);
                var bytes = r.ReadBytes(n);
                return (type == 0x63 ? Encoding.Unicode.GetString(bytes) : Ansi.GetString(bytes), NpgsqlDbType.Text);
            }
            // Parameter types outside these, such as uniqueidentifier, decimal or varbinary, are
            // not accepted, though SQL Server takes them.
            default: throw new NotSupportedException($"TDS parameter type 0x{type:X2}");
        }
    }

    void Execute(string sql, List<NpgsqlParameter> parameters, Tokens reply, bool rpc)
    {
        byte inner = rpc ? (byte)0xFF : (byte)0xFD;
        try
        {
            using var cmd = new NpgsqlCommand(sql, pg);
            cmd.Parameters.AddRange(parameters.ToArray());
            using var reader = cmd.ExecuteReader();
            do
            {
                if (reader.FieldCount == 0) continue;
                reply.ColumnMetadata(reader);
                long rows = 0;
                while (reader.Read()) { reply.Row(reader); rows++; }
                reply.Done(inner, 0x11, rows);
            } while (reader.NextResult());
            reader.Close();
            // The return status is always 0 and no output parameter values are sent, unlike SQL
            // Server, which returns the procedure's own.
            if (rpc) { reply.Token(0x79, BitConverter.GetBytes(0), false); reply.Done(0xFE, 0, 0); }
            else reply.Done(0xFD, (ushort)(reader.RecordsAffected >= 0 ? 0x10 : 0), Math.Max(0, reader.RecordsAffected));
        }
        catch (Exception ex)
        {
            reply.Reset();
            // Every failed statement reports error 50000, severity 16, with PostgreSQL's message,
            // rather than SQL Server's own error number for the failure.
            reply.Error(50000, 16, ex.Message);
            reply.Done(rpc ? (byte)0xFE : (byte)0xFD, 0x02, 0);
        }
    }

    void TransactionManager(byte[] d, Tokens reply)
    {
        int request = BitConverter.ToUInt16(d, SkipHeaders(d));
        var (sql, change) = request switch { 5 => ("BEGIN", 8), 7 => ("COMMIT", 9), 8 => ("ROLLBACK", 10), _ => (null, 0) };
        // Requests other than begin, commit and rollback, such as saving a transaction, get a bare
        // DONE and do nothing, unlike SQL Server.
        if (sql == null) { reply.Done(0xFD, 0, 0); return; }
        try
        {
            using (var cmd = new NpgsqlCommand(sql, pg)) cmd.ExecuteNonQuery();
            byte[] id = [8, .. TransactionId], none = [0];
            reply.EnvChange((byte)change, change == 8 ? id : none, change == 8 ? none : id);
            reply.Done(0xFD, 0, 0);
        }
        catch (NpgsqlException ex)
        {
            reply.Error(50000, 16, ex.Message);
            reply.Done(0xFD, 0x02, 0);
        }
    }
}
