// Stand-in for SQL Server 2017: the TDS 7.4 front of `serve`, as much of it as the client of 001_ADONET
// uses (plain TCP, LOGIN7 without a check, SQL batch, RPC sp_executesql). EXEC with an OUTPUT argument
// becomes CALL, any other EXEC SELECT * FROM name(args); other text goes to PostgreSQL as it is.
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;

static class Tds
{
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    public static void Serve(string pg)
    {
        var listener = new TcpListener(IPAddress.Loopback, 1433);
        listener.Start();
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => Session(client, pg)).Start();
        }
    }

    static void Session(TcpClient client, string pgText)
    {
        using var stream = client.GetStream();
        using var pg = new NpgsqlConnection(pgText);
        try
        {
            while (true)
            {
                var (type, message) = Receive(stream);
                var w = new BinaryWriter(new MemoryStream());
                var r = new BinaryReader(new MemoryStream(message));
                if (type == 0x12)
                    w.Write(new byte[] { 0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 0xFF, 14, 0, 0x03, 0xE8, 0, 0, 2 });
                else if (type == 0x10)
                {
                    // The login packet is not read. Whatever user, password or database the client
                    // sends, the session opens the wawi connection given to Serve.
                    pg.Open();
                    Token(w, 0xE3, t => { t.Write((byte)1); Name(t, "wawi"); Name(t, ""); });
                    Token(w, 0xE3, t => { t.Write((byte)7); t.Write((byte)5); t.Write(Collation); t.Write((byte)0); });
                    Token(w, 0xAD, t => { t.Write((byte)1); t.Write(new byte[] { 0x74, 0, 0, 4 }); Name(t, "SqlServer"); t.Write(new byte[] { 14, 0, 0x03, 0xE8 }); });
                    Done(w, 0xFD, 0, 0);
                }
                else if (type == 1)
                {
                    r.ReadBytes(r.ReadInt32() - 4);
                    Run(pg, w, Encoding.Unicode.GetString(r.ReadBytes(message.Length - (int)r.BaseStream.Position)), new(), false);
                }
                else if (type == 3)
                    Rpc(pg, w, r);
                else
                    Done(w, 0xFD, 0x20, 0);
                Send(stream, ((MemoryStream)w.BaseStream).ToArray());
            }
        }
        catch (EndOfStreamException) { }
        catch (IOException) { }
        finally { client.Dispose(); }
    }

    static (int, byte[]) Receive(Stream stream)
    {
        var message = new MemoryStream();
        var header = new byte[8];
        do
        {
            stream.ReadExactly(header);
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            stream.ReadExactly(body);
            message.Write(body);
        } while ((header[1] & 1) == 0);
        return (header[0], message.ToArray());
    }

    static void Send(Stream stream, byte[] data)
    {
        int at = 0, id = 1;
        do
        {
            int n = Math.Min(4088, data.Length - at);
            stream.Write(new byte[] { 4, (byte)(at + n == data.Length ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, (byte)id++, 0 });
            stream.Write(data, at, n);
            at += n;
        } while (at < data.Length);
    }

    // RPC sp_executesql: @stmt, @params, then the parameters of the statement.
    static void Rpc(NpgsqlConnection pg, BinaryWriter w, BinaryReader r)
    {
        r.ReadBytes(r.ReadInt32() - 4);
        if (r.ReadUInt16() != 0xFFFF || r.ReadUInt16() != 10)
        {
            Error(w, "only sp_executesql is served");
            return;
        }
        r.ReadUInt16();
        var parameters = new List<(string Name, object Value)>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            var name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
            r.ReadByte();
            parameters.Add((name, Value(r)));
        }
        Run(pg, w, (string)parameters[0].Value, parameters.Skip(2).ToList(), true);
    }

    static object Value(BinaryReader r)
    {
        // Only NVARCHAR and integer parameters are decoded, and any other type throws, whereas SQL
        // Server takes parameters of every type.
        var type = r.ReadByte();
        if (type == 0xE7)
        {
            r.ReadBytes(7);
            int length = r.ReadUInt16();
            return length == 0xFFFF ? DBNull.Value : Encoding.Unicode.GetString(r.ReadBytes(length));
        }
        if (type != 0x26)
            throw new NotSupportedException($"parameter type 0x{type:X2}");
        r.ReadByte();
        return r.ReadByte() switch
        {
            0 => DBNull.Value,
            1 => (short)r.ReadByte(),
            2 => r.ReadInt16(),
            4 => r.ReadInt32(),
            _ => r.ReadInt64()
        };
    }

    static void Run(NpgsqlConnection pg, BinaryWriter w, string sql, List<(string Name, object Value)> parameters, bool rpc)
    {
        var exec = Regex.Match(sql, @"^\s*EXEC(?:UTE)?\s+([\w.]+)\s*(.*?)[\s;]*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        var outputs = new List<string>();
        if (exec.Success)
        {
            var args = exec.Groups[2].Value;
            outputs = Regex.Matches(args, @"(@\w+)\s+OUT(?:PUT)?\b", RegexOptions.IgnoreCase).Select(m => m.Groups[1].Value).ToList();
            args = Regex.Replace(args, @"\s+OUT(?:PUT)?\b", "", RegexOptions.IgnoreCase);
            sql = (outputs.Count > 0 ? "CALL " : "SELECT * FROM ") + exec.Groups[1].Value + "(" + args + ")";
        }
        var returned = new List<(string Name, Type Type, object Value)>();
        try
        {
            using var cmd = new NpgsqlCommand(sql, pg);
            foreach (var p in parameters)
                cmd.Parameters.AddWithValue(p.Name.TrimStart('@'), p.Value);
            using var reader = cmd.ExecuteReader();
            if (outputs.Count > 0)
            {
                reader.Read();
                for (int i = 0; i < outputs.Count; i++)
                    returned.Add((outputs[i], reader.GetFieldType(i), reader.GetValue(i)));
            }
            else
            {
                do
                {
                    if (reader.FieldCount == 0)
                        continue;
                    w.Write((byte)0x81);
                    w.Write((ushort)reader.FieldCount);
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        w.Write(0);
                        w.Write((ushort)1);
                        TypeInfo(w, reader.GetFieldType(i));
                        Name(w, reader.GetName(i));
                    }
                    long rows = 0;
                    for (; reader.Read(); rows++)
                    {
                        w.Write((byte)0xD1);
                        for (int i = 0; i < reader.FieldCount; i++)
                            Value(w, reader.GetFieldType(i), reader.GetValue(i));
                    }
                    Done(w, rpc ? 0xFF : 0xFD, 0x11, rows);
                } while (reader.NextResult());
            }
            if (reader.RecordsAffected >= 0)
                Done(w, rpc ? 0xFF : 0xFD, 0x11, reader.RecordsAffected);
        }
        catch (NpgsqlException e)
        {
            Error(w, e is PostgresException p ? p.MessageText : e.Message);
            return;
        }
        if (!rpc)
        {
            Done(w, 0xFD, 0, 0);
            return;
        }
        w.Write((byte)0x79);
        w.Write(0);
        foreach (var (name, type, value) in returned)
        {
            w.Write((byte)0xAC);
            w.Write((ushort)parameters.FindIndex(p => p.Name == name));
            Name(w, name);
            w.Write((byte)1);
            w.Write(0);
            w.Write((ushort)1);
            TypeInfo(w, type);
            Value(w, type, value);
        }
        Done(w, 0xFE, 0, 0);
    }

    static int Size(Type type) =>
        type == typeof(short) ? 2 : type == typeof(int) ? 4 : type == typeof(long) ? 8 : 0;

    // INTN for whole numbers, NVARCHAR for all else.
    static void TypeInfo(BinaryWriter w, Type type)
    {
        if (Size(type) == 0)
        {
            w.Write((byte)0xE7);
            // Every text column is announced with the same maximum length, whatever size
            // PostgreSQL declares.
            w.Write((ushort)8000);
            w.Write(Collation);
        }
        else
        {
            w.Write((byte)0x26);
            w.Write((byte)Size(type));
        }
    }

    static void Value(BinaryWriter w, Type type, object value)
    {
        int size = Size(type);
        if (size > 0)
        {
            w.Write((byte)(value is DBNull ? 0 : size));
            if (value is not DBNull)
                w.Write(BitConverter.GetBytes(Convert.ToInt64(value)), 0, size);
        }
        else if (value is DBNull)
            w.Write((ushort)0xFFFF);
        else
        {
            // Decimals, dates and other non-integer values reach the client as invariant-culture
            // text, whereas SQL Server sends them in their own types.
            var text = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture));
            w.Write((ushort)text.Length);
            w.Write(text);
        }
    }

    static void Error(BinaryWriter w, string message)
    {
        Token(w, 0xAA, t =>
        {
            // Each PostgreSQL error goes out with the same fixed number, state and severity plus
            // its message text, whereas SQL Server gives each error its own number.
            t.Write(50000);
            t.Write((byte)1);
            t.Write((byte)16);
            t.Write((ushort)message.Length);
            t.Write(Encoding.Unicode.GetBytes(message));
            Name(t, "SqlServer");
            Name(t, "");
            t.Write(1);
        });
        Done(w, 0xFD, 2, 0);
    }

    static void Done(BinaryWriter w, int token, int status, long rows)
    {
        w.Write((byte)token);
        w.Write((ushort)status);
        w.Write((ushort)0);
        w.Write(rows);
    }

    static void Token(BinaryWriter w, byte token, Action<BinaryWriter> body)
    {
        var data = new MemoryStream();
        body(new BinaryWriter(data));
        w.Write(token);
        w.Write((ushort)data.Length);
        w.Write(data.ToArray());
    }

    static void Name(BinaryWriter w, string name)
    {
        w.Write((byte)name.Length);
        w.Write(Encoding.Unicode.GetBytes(name));
    }
}
