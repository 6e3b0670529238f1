// Stand-in for the EDOKA database server: one client connection, speaking the part of TDS 7.4
// (MS-TDS) that System.Data.SqlClient uses for EDKB17: PRELOGIN without encryption, LOGIN7,
// SQL batches and RPC calls, answered with result sets, output parameters and DONE tokens.
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace EdokaDb;

public class TdsSession
{
    const byte PacketBatch = 0x01, PacketRpc = 0x03, PacketReply = 0x04, PacketLogin = 0x10, PacketPrelogin = 0x12;
    const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10;
    const ushort CmdSelect = 0xC1, CmdInsert = 0xC3, CmdUpdate = 0xC5, CmdDefault = 0xE0;
    static readonly Encoding Latin1 = Encoding.Latin1;

    readonly TcpClient client;
    readonly Stream stream;
    readonly Database database;
    bool fmtOnly, browse;

    public TdsSession(TcpClient client, Database database)
    {
        this.client = client;
        this.database = database;
        stream = client.GetStream();
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                (byte type, byte[] data) = ReadMessage();
                if (data == null) break;
                var reply = new Reply();
                switch (type)
                {
                    case PacketPrelogin: Send(Prelogin()); continue;
                    case PacketLogin: Login(reply); break;
                    case PacketBatch: Batch(data, reply); break;
                    case PacketRpc: Rpc(data, reply); break;
                    // An attention or transaction manager request gets only a plain DONE here, so
                    // no transaction is begun or committed, where SQL Server would act on it.
                    default: reply.Done(0, 0, 0); break;
                }
                Send(reply.ToArray());
            }
        }
        catch (IOException) { }
        catch (Exception ex) { Console.Error.WriteLine(ex); }
        finally { client.Close(); }
    }

    (byte, byte[]) ReadMessage()
    {
        var message = new MemoryStream();
        byte type = 0;
        while (true)
        {
            byte[] header = ReadExactly(8);
            if (header == null) return (0, null);
            type = header[0];
            int length = header[2] << 8 | header[3];
            message.Write(ReadExactly(length - 8));
            if ((header[1] & 0x01) != 0) return (type, message.ToArray());
        }
    }

    byte[] ReadExactly(int count)
    {
        var buffer = new byte[count];
        for (int read = 0; read < count;)
        {
            int n = stream.Read(buffer, read, count - read);
            if (n == 0) return null;
            read += n;
        }
        return buffer;
    }

    void Send(byte[] payload)
    {
        // Replies are always cut into packets of 4096 bytes and the packet size asked for at login
        // is not read, while SQL Server uses the size agreed at login.
        const int size = 4096;
        byte packetId = 1;
        for (int offset = 0; offset < payload.Length || offset == 0; offset += size - 8)
        {
            int length = Math.Min(size - 8, payload.Length - offset);
            bool last = offset + length >= payload.Length;
            var header = new byte[] { PacketReply, (byte)(last ? 1 : 0), (byte)((length + 8) >> 8), (byte)(length + 8), 0, 0, packetId++, 0 };
            stream.Write(header);
            stream.Write(payload, offset, length);
            if (last) break;
        }
        stream.Flush();
    }

    static byte[] Prelogin()
    {
        // VERSION, ENCRYPTION (2 = not supported, so the login travels in plain text), MARS off.
        byte[] options = { 0x00, 0, 16, 0, 6, 0x01, 0, 22, 0, 1, 0x04, 0, 23, 0, 1, 0xFF };
        byte[] values = { 15, 0, 0x07, 0xD0, 0, 0, 2, 0 };
        return options.Concat(values).ToArray();
    }

    /// <summary>
    /// Any login is accepted without checking user or password. The reply always names the database
    /// "edoka", whatever database the client asked for, while SQL Server authenticates the login
    /// and opens the requested database.
    /// </summary>
    void Login(Reply reply)
    {
        reply.EnvChange(1, Reply.BVarChar("edoka"), Reply.BVarChar("master"));
        reply.EnvChange(7, new byte[] { 5 }.Concat(Reply.Collation).ToArray(), new byte[] { 0 });
        var ack = new MemoryStream();
        ack.WriteByte(1);
        ack.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
        ack.Write(Reply.BVarChar("EdokaDb"));
        ack.Write(new byte[] { 15, 0, 0x07, 0xD0 });
        reply.Token(0xAD, ack.ToArray());
        reply.Done(0, 0, 0);
    }

    static int SkipAllHeaders(byte[] data) => BitConverter.ToInt32(data, 0);

    void Batch(byte[] data, Reply reply)
    {
        int start = SkipAllHeaders(data);
        string sql = Encoding.Unicode.GetString(data, start, data.Length - start);
        try
        {
            // The client appends its SET options to the statement without a separating ';'.
            var statements = Regex.Split(sql, @";|(?=\bSET\s+(?:FMTONLY|NO_BROWSETABLE)\b)", RegexOptions.IgnoreCase);
            foreach (string statement in statements.Select(s => s.Trim()).Where(s => s.Length > 0))
                Execute(statement, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), reply, false);
            reply.Done(0, 0, 0);
        }
        catch (Exception ex)
        {
            reply.Error(ex.Message);
            reply.Done(DoneError, 0, 0);
        }
    }

    void Execute(string statement, Dictionary<string, object> parameters, Reply reply, bool inProc)
    {
        byte token = inProc ? (byte)0xFF : (byte)0xFD;
        string[] words = statement.Split((char[])null, 3, StringSplitOptions.RemoveEmptyEntries);
        // Only FMTONLY and NO_BROWSETABLE change anything; any other SET statement is answered
        // with DONE and has no effect, where SQL Server applies it.
        if (words[0].Equals("SET", StringComparison.OrdinalIgnoreCase))
        {
            bool on = statement.TrimEnd().EndsWith("ON", StringComparison.OrdinalIgnoreCase);
            if (words[1].Equals("FMTONLY", StringComparison.OrdinalIgnoreCase)) fmtOnly = on;
            if (words[1].Equals("NO_BROWSETABLE", StringComparison.OrdinalIgnoreCase)) browse = on;
            reply.Done(DoneMore, CmdDefault, 0, token);
            return;
        }
        if (fmtOnly && !words[0].Equals("SELECT", StringComparison.OrdinalIgnoreCase))
        {
            reply.Done(DoneMore, CmdDefault, 0, token);
            return;
        }
        Result result = database.ExecuteSql(statement, parameters, fmtOnly);
        if (result.Table != null)
        {
            reply.ResultSet(result.Table, result.Rows, browse);
            reply.Done(DoneMore | DoneCount, CmdSelect, result.Rows.Count, token);
        }
        else
        {
            reply.Done(DoneMore | DoneCount, statement.StartsWith("INSERT", StringComparison.OrdinalIgnoreCase) ? CmdInsert : CmdUpdate, result.Affected, token);
        }
    }

    void Rpc(byte[] data, Reply reply)
    {
        var reader = new BinaryReader(new MemoryStream(data));
        reader.BaseStream.Position = SkipAllHeaders(data);
        ushort nameLength = reader.ReadUInt16();
        string name = nameLength == 0xFFFF ? (reader.ReadUInt16() == 10 ? "sp_executesql" : "?") : Encoding.Unicode.GetString(reader.ReadBytes(nameLength * 2));
        reader.ReadUInt16();
        var parameters = new List<Parameter>();
        // A parameter of a type that ReadParameter does not handle throws before the try below, so
        // the connection is closed instead of getting the error reply SQL Server would send.
        while (reader.BaseStream.Position < data.Length)
            parameters.Add(ReadParameter(reader));
        try
        {
            if (name == "sp_executesql")
            {
                var values = parameters.Skip(2).ToDictionary(p => p.Name, p => p.Value, StringComparer.OrdinalIgnoreCase);
                Execute((string)parameters[0].Value, values, reply, true);
            }
            else
            {
                var values = parameters.ToDictionary(p => p.Name, p => p.Value, StringComparer.OrdinalIgnoreCase);
                Result result = database.CallProcedure(name, values);
                if (result.Table != null)
                {
                    reply.ResultSet(result.Table, result.Rows, false);
                    reply.Done(DoneMore | DoneCount, CmdSelect, result.Rows.Count, 0xFF);
                }
                reply.ReturnStatus(0);
                ushort ordinal = 0;
                foreach (Parameter p in parameters)
                {
                    if (p.Output) reply.ReturnValue(ordinal, p.Name, values[p.Name]);
                    ordinal++;
                }
                reply.Done(0, 0, 0, 0xFE);
                return;
            }
            reply.ReturnStatus(0);
            reply.Done(0, 0, 0, 0xFE);
        }
        catch (Exception ex)
        {
            reply.Error(ex.Message);
            reply.Done(DoneError, 0, 0, 0xFE);
        }
    }

    class Parameter
    {
        public string Name;
        public bool Output;
        public object Value;
    }

    static Parameter ReadParameter(BinaryReader reader)
    {
        var p = new Parameter();
        p.Name = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2));
        p.Output = (reader.ReadByte() & 0x01) != 0;
        byte type = reader.ReadByte();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6F: // INTN, BITN, FLTN, DATETIMN
                reader.ReadByte();
                p.Value = ReadFixed(type, reader.ReadBytes(reader.ReadByte()));
                break;
            case 0x30: case 0x34: case 0x38: case 0x7F: // INT1, INT2, INT4, INT8
                p.Value = ReadFixed(0x26, reader.ReadBytes(type == 0x30 ? 1 : type == 0x34 ? 2 : type == 0x38 ? 4 : 8));
                break;
            case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD: // (N)(VAR)CHAR, (VAR)BINARY
                ushort maxLength = reader.ReadUInt16();
                if (type != 0xA5 && type != 0xAD) reader.ReadBytes(5);
                byte[] bytes;
                if (maxLength == 0xFFFF)
                    bytes = ReadPlp(reader);
                else
                {
                    ushort length = reader.ReadUInt16();
                    bytes = length == 0xFFFF ? null : reader.ReadBytes(length);
                }
                p.Value = bytes == null ? null : type == 0xA5 || type == 0xAD ? bytes
                    : type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(bytes) : Latin1.GetString(bytes);
                break;
            case 0x22: case 0x23: case 0x63: // IMAGE, TEXT, NTEXT
                reader.ReadInt32();
                if (type != 0x22) reader.ReadBytes(5);
                int textLength = reader.ReadInt32();
                byte[] text = textLength == -1 ? null : reader.ReadBytes(textLength);
                p.Value = text == null ? null : type == 0x22 ? text : type == 0x63 ? Encoding.Unicode.GetString(text) : Latin1.GetString(text);
                break;
            default:
                throw new NotSupportedException("TDS type 0x" + type.ToString("X2") + " in parameter " + p.Name);
        }
        return p;
    }

    static object ReadFixed(byte type, byte[] bytes)
    {
        if (bytes.Length == 0) return null;
        switch (type)
        {
            case 0x68: return bytes[0] != 0 ? 1 : 0;
            case 0x6D: return bytes.Length == 4 ? BitConverter.ToSingle(bytes) : BitConverter.ToDouble(bytes);
            case 0x6F: return Reply.DecodeDateTime(bytes);
            default:
                long value = bytes.Length == 1 ? bytes[0] : bytes.Length == 2 ? BitConverter.ToInt16(bytes) : bytes.Length == 4 ? BitConverter.ToInt32(bytes) : BitConverter.ToInt64(bytes);
                return value >= int.MinValue && value <= int.MaxValue ? (int)value : value;
        }
    }

    static byte[] ReadPlp(BinaryReader reader)
    {
        if (reader.ReadUInt64() == ulong.MaxValue) return null;
        var content = new MemoryStream();
        for (uint chunk = reader.ReadUInt32(); chunk != 0; chunk = reader.ReadUInt32())
            content.Write(reader.ReadBytes((int)chunk));
        return content.ToArray();
    }
}

/// <summary>The tokens of one reply message.</summary>
public class Reply
{
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static readonly DateTime Epoch = new DateTime(1900, 1, 1);
    readonly MemoryStream buffer = new MemoryStream();
    readonly BinaryWriter writer;

    public Reply() { writer = new BinaryWriter(buffer); }

    public byte[] ToArray() => buffer.ToArray();

    public static byte[] BVarChar(string s) => new[] { (byte)s.Length }.Concat(Encoding.Unicode.GetBytes(s)).ToArray();

    static byte[] UsVarChar(string s) => BitConverter.GetBytes((ushort)s.Length).Concat(Encoding.Unicode.GetBytes(s)).ToArray();

    public void Token(byte token, byte[] content)
    {
        writer.Write(token);
        writer.Write((ushort)content.Length);
        writer.Write(content);
    }

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue) => Token(0xE3, new[] { type }.Concat(newValue).Concat(oldValue).ToArray());

    public void Done(ushort status, ushort command, long count, byte token = 0xFD)
    {
        writer.Write(token);
        writer.Write(status);
        writer.Write(command);
        writer.Write(count);
    }

    public void ReturnStatus(int value)
    {
        writer.Write((byte)0x79);
        writer.Write(value);
    }

    public void Error(string message)
    {
        var content = new MemoryStream();
        var w = new BinaryWriter(content);
        // Every failure is sent as error number 50000 with state 1 and severity 16, while SQL
        // Server gives the number of the actual error.
        w.Write(50000);
        w.Write((byte)1);
        w.Write((byte)16);
        w.Write(UsVarChar(message));
        w.Write(BVarChar("EdokaDb"));
        w.Write(BVarChar(""));
        w.Write(1);
        Token(0xAA, content.ToArray());
    }

    public void ReturnValue(ushort ordinal, string name, object value)
    {
        writer.Write((byte)0xAC);
        writer.Write(ordinal);
        writer.Write(BVarChar(name));
        writer.Write((byte)0x01);
        // An output parameter comes back as INT when its value is an int and as NVARCHAR
        // otherwise, not with the type the client declared as SQL Server does.
        var column = new Column { Name = name, Type = value is int ? "int" : "string" };
        writer.Write(0);
        writer.Write((ushort)0x01);
        TypeInfo(column);
        Value(column, value);
    }

    public void ResultSet(Table table, List<object[]> rows, bool browse)
    {
        writer.Write((byte)0x81);
        writer.Write((ushort)table.Columns.Count);
        foreach (Column column in table.Columns)
        {
            writer.Write(0);
            writer.Write((ushort)(0x01 | (column.Identity ? 0x10 : 0x08)));
            TypeInfo(column);
            writer.Write(BVarChar(column.Name));
        }
        if (browse)
        {
            var names = new MemoryStream();
            names.WriteByte(1);
            names.Write(UsVarChar(table.Name));
            Token(0xA4, names.ToArray());
            var info = new MemoryStream();
            for (int i = 0; i < table.Columns.Count; i++)
                info.Write(new byte[] { (byte)(i + 1), 1, (byte)(table.Columns[i].Key ? 0x08 : 0) });
            Token(0xA5, info.ToArray());
        }
        foreach (object[] row in rows)
        {
            writer.Write((byte)0xD1);
            for (int i = 0; i < table.Columns.Count; i++)
                Value(table.Columns[i], row[i]);
        }
    }

    void TypeInfo(Column column)
    {
        switch (column.Type)
        {
            case "int": writer.Write(new byte[] { 0x26, 4 }); break;
            case "datetime": writer.Write(new byte[] { 0x6F, 8 }); break;
            case "binary": writer.Write(new byte[] { 0xA5, 0xFF, 0xFF }); break;
            // All text columns are described with the same NVARCHAR type and maximum length, and
            // every binary column as VARBINARY(MAX), so the client does not see a column's real
            // size.
            default: writer.Write(new byte[] { 0xE7, 0x40, 0x1F }); writer.Write(Collation); break;
        }
    }

    void Value(Column column, object value)
    {
        switch (column.Type)
        {
            case "int":
                if (value == null) writer.Write((byte)0);
                else { writer.Write((byte)4); writer.Write(Convert.ToInt32(value)); }
                break;
            case "datetime":
                if (value == null) writer.Write((byte)0);
                else { writer.Write((byte)8); writer.Write(EncodeDateTime((DateTime)value)); }
                break;
            case "binary":
                if (value == null) { writer.Write(ulong.MaxValue); break; }
                var bytes = (byte[])value;
                writer.Write((ulong)bytes.Length);
                if (bytes.Length > 0) { writer.Write(bytes.Length); writer.Write(bytes); }
                writer.Write(0);
                break;
            default:
                if (value == null) { writer.Write((ushort)0xFFFF); break; }
                byte[] text = Encoding.Unicode.GetBytes(Convert.ToString(value));
                writer.Write((ushort)text.Length);
                writer.Write(text);
                break;
        }
    }

    /// <summary>SQL Server's DATETIME: days since 1900-01-01, then 1/300 seconds since midnight.</summary>
    public static byte[] EncodeDateTime(DateTime value)
    {
        int days = (value.Date - Epoch).Days;
        uint ticks = (uint)Math.Round(value.TimeOfDay.TotalMilliseconds * 0.3);
        return BitConverter.GetBytes(days).Concat(BitConverter.GetBytes(ticks)).ToArray();
    }

    public static DateTime DecodeDateTime(byte[] bytes) =>
        Epoch.AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(bytes, 4) / 0.3));
}
