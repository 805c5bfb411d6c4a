// Stands in for SQL Server: one client's TDS 7.4 conversation. PRELOGIN (no encryption), LOGIN7 (any
// user and password), SQL batches and RPC requests; results go back as COLMETADATA, ROW and DONE
// tokens, a failing statement as an ERROR token.
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlStandIn;

sealed class Session
{
    const int PacketSize = 4096;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    readonly TcpClient client;
    readonly NetworkStream stream;
    readonly Engine engine;

    public Session(TcpClient client, Engine engine)
    {
        this.client = client;
        stream = client.GetStream();
        this.engine = engine;
    }

    public void Run()
    {
        try
        {
            while (Receive(out byte type, out byte[] data))
            {
                BinaryWriter w = Writer();
                switch (type)
                {
                    case 0x12: Prelogin(w); break;
                    case 0x10: Login(w, data); break;
                    // Each request is answered in full before the next one is read, so an
                    // attention has nothing to cancel and only gets its acknowledging DONE.
                    case 0x06: Done(w, 0xFD, 0x20, 0); break;
                    case 0x01:
                    case 0x03:
                        try
                        {
                            if (type == 0x01) Results(w, engine.Execute(Text(data, Headers(data), data.Length - Headers(data)), new()), false);
                            else Rpc(w, data);
                        }
                        catch (Exception ex)
                        {
                            Error(w, ex.Message);
                            Done(w, type == 0x01 ? (byte)0xFD : (byte)0xFE, 0x02, 0);
                        }
                        break;
                    default: Error(w, "Unsupported request type " + type); Done(w, 0xFD, 0x02, 0); break;
                }
                Send(((MemoryStream)w.BaseStream).ToArray());
            }
        }
        catch (IOException) { }
        finally { client.Close(); }
    }

    bool Receive(out byte type, out byte[] data)
    {
        var message = new MemoryStream();
        var header = new byte[8];
        type = 0;
        data = null;
        do
        {
            if (!Fill(header)) return false;
            type = header[0];
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            if (!Fill(body)) return false;
            message.Write(body);
        } while ((header[1] & 0x01) == 0);
        data = message.ToArray();
        return true;
    }

    bool Fill(byte[] buffer)
    {
        for (int read = 0, n; read < buffer.Length; read += n)
            if ((n = stream.Read(buffer, read, buffer.Length - read)) == 0) return false;
        return true;
    }

    void Send(byte[] message)
    {
        for (int offset = 0, id = 1; ; offset += PacketSize - 8, id++)
        {
            int length = Math.Min(PacketSize - 8, message.Length - offset);
            bool last = offset + length == message.Length;
            // Every session reports SPID 51 in its packet headers, whereas SQL Server gives each
            // session its own.
            stream.Write(new byte[] { 0x04, (byte)(last ? 1 : 0), (byte)((length + 8) >> 8), (byte)(length + 8), 0, 51, (byte)id, 0 });
            stream.Write(message, offset, length);
            if (last) return;
        }
    }

    static string Text(byte[] data, int offset, int bytes) => Encoding.Unicode.GetString(data, offset, bytes);

    static int Headers(byte[] data) => BitConverter.ToInt32(data, 0);

    static void Prelogin(BinaryWriter w)
    {
        // VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS, then the terminator and their data.
        byte[][] options = { new byte[] { 16, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, Array.Empty<byte>(), new byte[] { 0 } };
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            w.Write(new byte[] { (byte)i, (byte)(offset >> 8), (byte)offset, 0, (byte)options[i].Length });
            offset += options[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (byte[] option in options) w.Write(option);
    }

    static void Login(BinaryWriter w, byte[] data)
    {
        string database = Text(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2);
        // LOGINACK (TDS 7.4), then the database, the packet size and the collation.
        Token(w, 0xAD, t => { t.Write(new byte[] { 1, 0x74, 0, 0, 4 }); BVarchar(t, "SqlStandIn"); t.Write(new byte[] { 16, 0, 0, 0 }); });
        // The requested database is echoed back without being checked; SQL Server fails the login
        // when the database does not exist.
        EnvChange(w, 1, database.Length > 0 ? database : "master");
        EnvChange(w, 4, PacketSize.ToString());
        Token(w, 0xE3, t => { t.Write(new byte[] { 7, 5 }); t.Write(Collation); t.Write((byte)0); });
        Done(w, 0xFD, 0, 0);
    }

    void Rpc(BinaryWriter w, byte[] data)
    {
        var r = new BinaryReader(new MemoryStream(data), Encoding.Unicode);
        r.BaseStream.Position = Headers(data);
        int nameLength = r.ReadUInt16();
        string name = nameLength == 0xFFFF ? ((int)r.ReadUInt16()).ToString() : new string(r.ReadChars(nameLength));
        r.ReadUInt16();
        var arguments = new List<(string Name, object Value)>();
        while (r.BaseStream.Position < data.Length && data[r.BaseStream.Position] != 0xFF)
        {
            string argument = new string(r.ReadChars(r.ReadByte()));
            // Parameter status flags are skipped, so OUTPUT parameters get no RETURNVALUE tokens
            // back as they would from SQL Server.
            r.ReadByte();
            arguments.Add((argument, Value(r)));
        }
        if (name is "10" or "sp_executesql")
        {
            // @stmt, @params, then the values; FreeTDS leaves them unnamed, in the order that @params declares them.
            string[] declared = Regex.Matches((string)arguments[1].Value, @"@\w+").Select(m => m.Value).ToArray();
            var values = arguments.Skip(2).Select((a, i) => (Name: a.Name.Length > 0 ? a.Name : declared[i], a.Value)).ToDictionary(a => a.Name, a => a.Value);
            Results(w, engine.Execute((string)arguments[0].Value, values), true);
        }
        else Results(w, engine.Call(name, arguments), true);
    }

    /// <summary>Reads one RPC parameter's TYPE_INFO and value.</summary>
    static object Value(BinaryReader r)
    {
        byte type = r.ReadByte();
        int length;
        switch (type)
        {
            case 0x1F: return DBNull.Value;
            case 0x30: return (long)r.ReadByte();
            case 0x32: return (long)r.ReadByte();
            case 0x34: return (long)r.ReadInt16();
            case 0x38: return (long)r.ReadInt32();
            case 0x7F: return r.ReadInt64();
            case 0x3B: return (double)r.ReadSingle();
            case 0x3E: return r.ReadDouble();
            case 0x26: case 0x68: case 0x6D:              // INTN, BITN, FLTN
                r.ReadByte();
                length = r.ReadByte();
                if (length == 0) return DBNull.Value;
                byte[] bytes = r.ReadBytes(length);
                if (type == 0x6D) return length == 4 ? BitConverter.ToSingle(bytes) : BitConverter.ToDouble(bytes);
                return length switch { 1 => (long)bytes[0], 2 => (long)BitConverter.ToInt16(bytes), 4 => (long)BitConverter.ToInt32(bytes), _ => BitConverter.ToInt64(bytes) };
            case 0xA7: case 0xAF: case 0xE7: case 0xEF:    // varchar, char, nvarchar, nchar
            case 0x23: case 0x63:                          // text, ntext
                bool wide = type is 0xE7 or 0xEF or 0x63;
                bool large = type is 0x23 or 0x63;
                int maximum = large ? r.ReadInt32() : r.ReadUInt16();
                r.ReadBytes(5);
                byte[] text;
                if (maximum == 0xFFFF && !large)
                {
                    if (r.ReadUInt64() == ulong.MaxValue) return DBNull.Value;
                    var chunks = new MemoryStream();
                    for (int chunk; (chunk = r.ReadInt32()) > 0;) chunks.Write(r.ReadBytes(chunk));
                    text = chunks.ToArray();
                }
                else
                {
                    length = large ? r.ReadInt32() : r.ReadUInt16();
                    if (length == -1 || (!large && length == 0xFFFF)) return DBNull.Value;
                    text = r.ReadBytes(length);
                }
                // Non-Unicode text is decoded as Latin-1, whatever collation the client sent.
                return wide ? Encoding.Unicode.GetString(text) : Encoding.Latin1.GetString(text);
            // Types such as datetime, decimal or uniqueidentifier end here, and the whole request
            // fails with an ERROR token instead of being run.
            default:
                throw new NotSupportedException("Unsupported parameter type 0x" + type.ToString("X2"));
        }
    }

    /// <summary>Result sets, then DONE (a batch) or RETURNSTATUS and DONEPROC (an RPC).</summary>
    static void Results(BinaryWriter w, Outcome outcome, bool rpc)
    {
        for (int s = 0; s < outcome.Sets.Count; s++)
        {
            ResultSet set = outcome.Sets[s];
            w.Write((byte)0x81);
            w.Write((ushort)set.Names.Length);
            foreach (var (name, type) in set.Names.Zip(set.Types))
            {
                w.Write(0u);
                w.Write((ushort)1);
                // Every column goes out as nvarchar(max), an 8-byte INTN or an 8-byte FLTN,
                // whatever type the SQL declared.
                if (type == typeof(string)) { w.Write(new byte[] { 0xE7, 0xFF, 0xFF }); w.Write(Collation); }
                else w.Write(new byte[] { type == typeof(long) ? (byte)0x26 : (byte)0x6D, 8 });
                BVarchar(w, name);
            }
            foreach (object[] row in set.Rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < row.Length; i++)
                {
                    if (set.Types[i] != typeof(string))
                    {
                        if (row[i] is DBNull) { w.Write((byte)0); continue; }
                        w.Write((byte)8);
                        if (set.Types[i] == typeof(long)) w.Write(Convert.ToInt64(row[i])); else w.Write(Convert.ToDouble(row[i]));
                    }
                    else if (row[i] is DBNull) w.Write(ulong.MaxValue);
                    else
                    {
                        byte[] text = Encoding.Unicode.GetBytes(Convert.ToString(row[i], System.Globalization.CultureInfo.InvariantCulture));
                        w.Write((ulong)text.Length);
                        if (text.Length > 0) { w.Write(text.Length); w.Write(text); }
                        w.Write(0);
                    }
                }
            }
            bool last = s == outcome.Sets.Count - 1 && !rpc;
            Done(w, rpc ? (byte)0xFF : (byte)0xFD, (ushort)(last ? 0x10 : 0x11), set.Rows.Count, 0xC1);
        }
        if (rpc)
        {
            w.Write((byte)0x79);
            // The return status is always 0, so a procedure's RETURN value is not passed on.
            w.Write(0);
            Done(w, 0xFE, (ushort)(outcome.Sets.Count == 0 ? 0x10 : 0), outcome.Affected);
        }
        else if (outcome.Sets.Count == 0) Done(w, 0xFD, 0x10, outcome.Affected);
    }

    /// <summary>Error 50000, state 1, class 16: the client raises its own exception with the message.</summary>
    static void Error(BinaryWriter w, string message) => Token(w, 0xAA, t =>
    {
        t.Write(50000);
        t.Write(new byte[] { 1, 16 });
        t.Write((ushort)message.Length);
        t.Write(message.ToCharArray());
        BVarchar(t, "SqlStandIn");
        BVarchar(t, "");
        t.Write(1);
    });

    static void Done(BinaryWriter w, byte token, ushort status, long rows, ushort command = 0)
    {
        w.Write(token);
        w.Write(status);
        w.Write(command);
        w.Write(rows);
    }

    static void EnvChange(BinaryWriter w, byte type, string value) => Token(w, 0xE3, t => { t.Write(type); BVarchar(t, value); BVarchar(t, value); });

    /// <summary>A token with its length before its body.</summary>
    static void Token(BinaryWriter w, byte token, Action<BinaryWriter> write)
    {
        BinaryWriter body = Writer();
        write(body);
        w.Write(token);
        w.Write((ushort)body.BaseStream.Length);
        w.Write(((MemoryStream)body.BaseStream).ToArray());
    }

    static BinaryWriter Writer() => new(new MemoryStream(), Encoding.Unicode);

    static void BVarchar(BinaryWriter w, string value)
    {
        w.Write((byte)value.Length);
        w.Write(value.ToCharArray());
    }
}
