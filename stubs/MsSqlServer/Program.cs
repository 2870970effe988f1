// Stand-in for SQL Server. It speaks the part of TDS 7.4 that Mono's SqlClient uses (PRELOGIN
// without encryption, LOGIN7, SQL batches, sp_executesql RPCs) and hands the login and the SQL on
// to PostgreSQL. Usage: MsSqlServer [port, 1433] [PostgreSQL port, 5432]; it binds to 127.0.0.1.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Npgsql;

static class Program
{
    public static int PostgresPort = 5432;

    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 1433;
        if (args.Length > 1) PostgresPort = int.Parse(args[1]);
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            Task.Run(() => new Session(client).Run());
        }
    }
}

class Session
{
    // SQL_Latin1_General_CP1_CI_AS: LCID 0x0409 with its flags, then the sort id.
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    const byte Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;
    const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttention = 0x20;

    readonly TcpClient client;
    readonly NetworkStream stream;
    NpgsqlConnection postgres;
    byte packetId;

    public Session(TcpClient client)
    {
        this.client = client;
        stream = client.GetStream();
    }

    public void Run()
    {
        try
        {
            while (true)
            {
                byte[] data = ReadMessage(out int type);
                if (data == null) return;
                var tokens = new BinaryWriter(new MemoryStream(), Encoding.Unicode);
                switch (type)
                {
                    case 0x12: PreLogin(tokens); break;
                    case 0x10: Login(data, tokens); break;
                    case 0x01: Execute(Encoding.Unicode.GetString(data, SkipHeaders(data), data.Length - SkipHeaders(data)), new List<NpgsqlParameter>(), false, tokens); break;
                    case 0x03: Rpc(data, tokens); break;
                    // Answers with only a DONE carrying the attention flag. Requests are handled
                    // one at a time here, so no batch is running to cancel, whereas SQL Server
                    // cancels the batch in progress.
                    case 0x06: DoneToken(tokens, Done, DoneAttention, 0, 0); break;
                    default: throw new InvalidDataException($"TDS message type {type} is not supported");
                }
                Send(((MemoryStream)tokens.BaseStream).ToArray());
            }
        }
        catch (Exception e)
        {
            Console.Error.WriteLine(e.Message);
        }
        finally
        {
            postgres?.Dispose();
            client.Dispose();
        }
    }

    // A message is one or more packets; the last has bit 0 of its status set.
    byte[] ReadMessage(out int type)
    {
        var message = new MemoryStream();
        var header = new byte[8];
        type = -1;
        while (true)
        {
            int first = stream.ReadByte();
            if (first < 0) return null;
            header[0] = (byte)first;
            stream.ReadExactly(header, 1, 7);
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            stream.ReadExactly(body);
            message.Write(body);
            type = header[0];
            if ((header[1] & 1) == 1) return message.ToArray();
        }
    }

    void Send(byte[] payload)
    {
        // Packets are cut at a fixed 4096 bytes rather than at a size agreed at login, as SQL
        // Server does.
        const int size = 4096 - 8;
        int offset = 0;
        do
        {
            int length = Math.Min(size, payload.Length - offset);
            bool last = offset + length == payload.Length;
            byte[] header = { 0x04, (byte)(last ? 1 : 0), (byte)((length + 8) >> 8), (byte)(length + 8), 0, 0, ++packetId, 0 };
            stream.Write(header);
            stream.Write(payload, offset, length);
            offset += length;
        } while (offset < payload.Length);
    }

    static int SkipHeaders(byte[] data) => (int)BitConverter.ToUInt32(data, 0);

    // Options VERSION, ENCRYPTION (not supported, so the client stays in plain text), INSTOPT, MARS.
    static void PreLogin(BinaryWriter w)
    {
        byte[][] values = { new byte[] { 11, 0, 0x0B, 0xB8, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[] { 0 } };
        byte[] options = { 0, 1, 2, 4 };
        int offset = values.Length * 5 + 1;
        for (int i = 0; i < values.Length; i++)
        {
            w.Write(options[i]);
            w.Write((byte)(offset >> 8)); w.Write((byte)offset);
            w.Write((byte)0); w.Write((byte)values[i].Length);
            offset += values[i].Length;
        }
        w.Write((byte)0xFF);
        foreach (byte[] value in values) w.Write(value);
    }

    void Login(byte[] d, BinaryWriter w)
    {
        string Field(int at) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2);
        string user = Field(40), database = Field(68);
        // The client swaps the nibbles of each password byte and XORs it with 0xA5.
        var password = new byte[BitConverter.ToUInt16(d, 46) * 2];
        for (int i = 0; i < password.Length; i++)
        {
            int b = d[BitConverter.ToUInt16(d, 44) + i] ^ 0xA5;
            password[i] = (byte)((b << 4 | b >> 4) & 0xFF);
        }
        // The login and password are checked by PostgreSQL, not against SQL Server logins. When no
        // database is given, the user name is used as the database name instead of the login's
        // default database.
        var builder = new NpgsqlConnectionStringBuilder
        {
            Host = "127.0.0.1", Port = Program.PostgresPort, Username = user,
            Password = Encoding.Unicode.GetString(password), Database = database.Length > 0 ? database : user,
        };
        try
        {
            postgres = new NpgsqlConnection(builder.ConnectionString);
            postgres.Open();
        }
        catch (Exception e)
        {
            Console.Error.WriteLine(e.Message);
            ErrorToken(w, 18456, 14, $"Login failed for user '{user}'.");
            DoneToken(w, Done, DoneError, 0, 0);
            return;
        }
        Token(w, 0xE3, t => { t.Write((byte)1); BVarChar(t, builder.Database); BVarChar(t, ""); });
        // The collation reported is fixed, whatever the database's own collation is.
        Token(w, 0xE3, t => { t.Write((byte)7); t.Write((byte)Collation.Length); t.Write(Collation); t.Write((byte)0); });
        Token(w, 0xAD, t =>
        {
            t.Write((byte)1);
            t.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            BVarChar(t, "SQL Server stand-in");
            t.Write(new byte[] { 11, 0, 0x0B, 0xB8 });
        });
        DoneToken(w, Done, 0, 0, 0);
    }

    // Only sp_executesql (procedure id 10): its first parameter is the SQL, its second the
    // declarations, and the rest are the values, taken by name.
    void Rpc(byte[] d, BinaryWriter w)
    {
        int pos = SkipHeaders(d);
        ushort nameLength = BitConverter.ToUInt16(d, pos);
        pos += 2;
        string procedure = nameLength == 0xFFFF ? (BitConverter.ToUInt16(d, pos) == 10 ? "sp_executesql" : "") : Encoding.Unicode.GetString(d, pos, nameLength * 2);
        pos += nameLength == 0xFFFF ? 2 : nameLength * 2;
        pos += 2;
        var values = new List<NpgsqlParameter>();
        while (pos < d.Length && d[pos] != 0xFF && d[pos] != 0x80)
        {
            string name = Encoding.Unicode.GetString(d, pos + 1, d[pos] * 2);
            pos += 1 + d[pos] * 2 + 1;
            values.Add(new NpgsqlParameter(name, ReadValue(d, ref pos)));
        }
        // Every procedure other than sp_executesql, whether or not it exists, gets error 2812,
        // whereas SQL Server runs any stored procedure by name.
        if (!string.Equals(procedure, "sp_executesql", StringComparison.OrdinalIgnoreCase) || values.Count == 0)
        {
            ErrorToken(w, 2812, 16, $"Could not find stored procedure '{procedure}'.");
            DoneToken(w, DoneProc, DoneError, 0, 0);
            return;
        }
        // The declarations in the second parameter are never read, so each value's type comes only
        // from its TDS type info. SQL Server checks the values against those declarations.
        Execute((string)values[0].Value, values.Skip(2).ToList(), true, w);
    }

    // EXEC name args becomes a call of the PostgreSQL function of that name; other SQL goes on as
    // it is, with @name parameters.
    void Execute(string sql, List<NpgsqlParameter> parameters, bool rpc, BinaryWriter w)
    {
        Match exec = Regex.Match(sql, @"^\s*EXEC(UTE)?\s+([\w.\[\]""]+)\s*(.*?)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        if (exec.Success) sql = $"SELECT * FROM {exec.Groups[2].Value.Replace("[", "").Replace("]", "")}({exec.Groups[3].Value})";
        try
        {
            using var command = new NpgsqlCommand(sql, postgres);
            command.Parameters.AddRange(parameters.ToArray());
            using NpgsqlDataReader reader = command.ExecuteReader();
            do
            {
                if (reader.FieldCount > 0) Results(reader, rpc ? DoneInProc : Done, w);
            } while (reader.NextResult());
            int affected = reader.RecordsAffected;
            ushort count = affected >= 0 ? DoneCount : (ushort)0;
            if (rpc)
            {
                DoneToken(w, DoneInProc, (ushort)(count | DoneMore), 0xC3, affected);
                DoneToken(w, DoneProc, 0, 0, 0);
            }
            else DoneToken(w, Done, count, 0xC3, affected);
        }
        catch (Exception e) when (e is NpgsqlException || e is InvalidOperationException)
        {
            // Every PostgreSQL or reader error is sent as number 50000 with PostgreSQL's message,
            // not with the number SQL Server would give the same failure.
            ErrorToken(w, 50000, 16, e.Message);
            DoneToken(w, rpc ? DoneProc : Done, DoneError, 0, 0);
        }
    }

    enum Kind { Text, Integer, Decimal, Float, Boolean, DateTime }

    static void Results(NpgsqlDataReader reader, byte done, BinaryWriter w)
    {
        int n = reader.FieldCount;
        var rows = new List<object[]>();
        while (reader.Read())
        {
            var row = new object[n];
            reader.GetValues(row);
            rows.Add(row);
        }
        var kinds = new Kind[n];
        var sizes = new byte[n];
        w.Write((byte)0x81);
        w.Write((ushort)n);
        for (int i = 0; i < n; i++)
        {
            Type type = reader.GetFieldType(i);
            (kinds[i], sizes[i]) = type == typeof(short) ? (Kind.Integer, (byte)2) : type == typeof(int) ? (Kind.Integer, (byte)4)
                : type == typeof(long) ? (Kind.Integer, (byte)8) : type == typeof(double) ? (Kind.Float, (byte)8)
                : type == typeof(float) ? (Kind.Float, (byte)4) : type == typeof(bool) ? (Kind.Boolean, (byte)1)
                : type == typeof(DateTime) || type == typeof(DateOnly) ? (Kind.DateTime, (byte)8) : type == typeof(decimal) ? (Kind.Decimal, (byte)17) : (Kind.Text, (byte)0);
            // Every column is sent with user type 0 and is marked nullable, whatever the source
            // column allows.
            w.Write(0u);
            w.Write((ushort)0x0001);
            switch (kinds[i])
            {
                case Kind.Integer: w.Write((byte)0x26); w.Write(sizes[i]); break;
                case Kind.Float: w.Write((byte)0x6D); w.Write(sizes[i]); break;
                case Kind.Boolean: w.Write((byte)0x68); w.Write(sizes[i]); break;
                case Kind.DateTime: w.Write((byte)0x6F); w.Write(sizes[i]); break;
                case Kind.Decimal:
                    // One scale for the column: the largest among its values.
                    byte scale = 0;
                    foreach (object[] row in rows)
                        if (row[i] is decimal m) scale = Math.Max(scale, (byte)(decimal.GetBits(m)[3] >> 16 & 0xFF));
                    sizes[i] = scale;
                    // Precision is always 38, and the scale comes from the values rather than a
                    // declared column type. With no non-null value, the scale is 0.
                    w.Write(new byte[] { 0x6A, 17, 38, scale });
                    break;
                // Every other type, strings included, is sent as nvarchar(max), where SQL Server
                // would send the column's declared type.
                default: w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Collation); break;
            }
            BVarChar(w, reader.GetName(i));
        }
        foreach (object[] row in rows)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < n; i++) WriteValue(w, kinds[i], sizes[i], row[i]);
        }
        DoneToken(w, done, DoneCount | DoneMore, 0xC1, rows.Count);
    }

    static void WriteValue(BinaryWriter w, Kind kind, byte size, object value)
    {
        if (value is DBNull || value == null)
        {
            if (kind == Kind.Text) w.Write(ulong.MaxValue); else w.Write((byte)0);
            return;
        }
        switch (kind)
        {
            case Kind.Integer:
                w.Write(size);
                if (size == 2) w.Write((short)value); else if (size == 4) w.Write((int)value); else w.Write((long)value);
                break;
            case Kind.Float:
                w.Write(size);
                if (size == 4) w.Write((float)value); else w.Write((double)value);
                break;
            case Kind.Boolean:
                w.Write((byte)1);
                w.Write((byte)((bool)value ? 1 : 0));
                break;
            case Kind.DateTime:
                var date = value is DateOnly day ? day.ToDateTime(TimeOnly.MinValue) : (DateTime)value;
                long days = (long)(date.Date - new DateTime(1900, 1, 1)).TotalDays;
                long ticks = (long)Math.Round(date.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                if (ticks >= 300L * 86400) { days++; ticks -= 300L * 86400; }
                w.Write((byte)8);
                w.Write((int)days);
                w.Write((uint)ticks);
                break;
            case Kind.Decimal:
                // The sign byte, then the value times 10^scale as a 16-byte little-endian integer.
                var number = (decimal)value;
                int[] bits = decimal.GetBits(number);
                var mantissa = new BigInteger((uint)bits[2]) << 64 | new BigInteger((uint)bits[1]) << 32 | new BigInteger((uint)bits[0]);
                mantissa *= BigInteger.Pow(10, size - (bits[3] >> 16 & 0xFF));
                var digits = new byte[16];
                mantissa.ToByteArray(true).CopyTo(digits, 0);
                w.Write((byte)17);
                w.Write((byte)(number < 0 ? 0 : 1));
                w.Write(digits);
                break;
            default:
                // nvarchar(max) goes as PLP: total length, one chunk, and a zero terminator.
                byte[] text = Encoding.Unicode.GetBytes(value is IFormattable f ? f.ToString(null, System.Globalization.CultureInfo.InvariantCulture) : value.ToString());
                w.Write((ulong)text.Length);
                if (text.Length > 0) { w.Write((uint)text.Length); w.Write(text); }
                w.Write(0u);
                break;
        }
    }

    // Reads one RPC parameter's TYPE_INFO and value.
    static object ReadValue(byte[] d, ref int pos)
    {
        byte type = d[pos++];
        int scale = 0;
        byte[] value;
        switch (type)
        {
            case 0x30: case 0x32: value = Take(d, ref pos, 1); break;
            case 0x34: value = Take(d, ref pos, 2); break;
            case 0x38: case 0x3B: case 0x3A: case 0x7A: value = Take(d, ref pos, 4); break;
            case 0x7F: case 0x3E: case 0x3D: case 0x3C: value = Take(d, ref pos, 8); break;
            case 0x1F: return DBNull.Value;
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
            case 0x6A: case 0x6C: case 0x28: case 0x29: case 0x2A:
                // A one-byte length follows the type's own details; 0 is NULL.
                pos += type == 0x6A || type == 0x6C ? 3 : type == 0x28 ? 0 : 1;
                scale = d[pos - 1];
                value = Take(d, ref pos, d[pos++]);
                if (value.Length == 0) return DBNull.Value;
                break;
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                ushort max = BitConverter.ToUInt16(d, pos);
                pos += type == 0xA5 || type == 0xAD ? 2 : 7;
                if (max == 0xFFFF) value = Plp(d, ref pos);
                else
                {
                    ushort length = BitConverter.ToUInt16(d, pos);
                    pos += 2;
                    value = length == 0xFFFF ? null : Take(d, ref pos, length);
                }
                if (value == null) return DBNull.Value;
                break;
            case 0x23: case 0x63: case 0x22:
                pos += type == 0x22 ? 4 : 9;
                uint size = BitConverter.ToUInt32(d, pos);
                pos += 4;
                if (size == uint.MaxValue) return DBNull.Value;
                value = Take(d, ref pos, (int)size);
                break;
            default: throw new InvalidDataException($"parameter type 0x{type:X2} is not supported");
        }
        switch (type)
        {
            case 0x30: case 0x34: case 0x38: case 0x7F: case 0x26:
                return value.Length == 1 ? (short)value[0] : value.Length == 2 ? BitConverter.ToInt16(value) : value.Length == 4 ? BitConverter.ToInt32(value) : BitConverter.ToInt64(value);
            case 0x32: case 0x68: return value[0] != 0;
            case 0x3B: case 0x3E: case 0x6D: return value.Length == 4 ? BitConverter.ToSingle(value) : BitConverter.ToDouble(value);
            case 0x3C: case 0x7A: case 0x6E:
                return (value.Length == 4 ? BitConverter.ToInt32(value) : (long)BitConverter.ToInt32(value) << 32 | BitConverter.ToUInt32(value, 4)) / 10000m;
            case 0x3D: case 0x3A: case 0x6F:
                return value.Length == 4
                    ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(value)).AddMinutes(BitConverter.ToUInt16(value, 2))
                    : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(value)).AddTicks((long)Math.Round(BitConverter.ToUInt32(value, 4) * (double)TimeSpan.TicksPerSecond / 300));
            case 0x6A: case 0x6C:
                var digits = new byte[12];
                Array.Copy(value, 1, digits, 0, Math.Min(12, value.Length - 1));
                return new decimal(BitConverter.ToInt32(digits), BitConverter.ToInt32(digits, 4), BitConverter.ToInt32(digits, 8), value[0] == 0, (byte)scale);
            case 0x24: return new Guid(value);
            case 0x28: return new DateTime(1, 1, 1).AddDays(value[0] | value[1] << 8 | value[2] << 16);
            case 0x29: case 0x2A:
                var time = new byte[8];
                Array.Copy(value, 0, time, 0, type == 0x29 ? value.Length : value.Length - 3);
                long ticks = BitConverter.ToInt64(time) * (long)Math.Pow(10, 7 - scale);
                if (type == 0x29) return new TimeSpan(ticks);
                int at = value.Length - 3;
                return new DateTime(1, 1, 1).AddDays(value[at] | value[at + 1] << 8 | value[at + 2] << 16).AddTicks(ticks);
            case 0xE7: case 0xEF: case 0x63: return Encoding.Unicode.GetString(value);
            case 0xA7: case 0xAF: case 0x23: return Encoding.Latin1.GetString(value);
            default: return value;
        }
    }

    static byte[] Take(byte[] d, ref int pos, int count)
    {
        byte[] value = d.AsSpan(pos, count).ToArray();
        pos += count;
        return value;
    }

    // PLP: an 8-byte total length (all ones for NULL), then chunks with a 4-byte length up to a zero one.
    static byte[] Plp(byte[] d, ref int pos)
    {
        bool isNull = BitConverter.ToUInt64(d, pos) == ulong.MaxValue;
        pos += 8;
        if (isNull) return null;
        var value = new MemoryStream();
        for (int length; (length = (int)BitConverter.ToUInt32(d, pos)) > 0; pos += length)
        {
            pos += 4;
            value.Write(d, pos, length);
        }
        pos += 4;
        return value.ToArray();
    }

    static void Token(BinaryWriter w, byte type, Action<BinaryWriter> body)
    {
        var content = new BinaryWriter(new MemoryStream(), Encoding.Unicode);
        body(content);
        byte[] bytes = ((MemoryStream)content.BaseStream).ToArray();
        w.Write(type);
        w.Write((ushort)bytes.Length);
        w.Write(bytes);
    }

    static void BVarChar(BinaryWriter w, string text)
    {
        w.Write((byte)text.Length);
        w.Write(Encoding.Unicode.GetBytes(text));
    }

    static void ErrorToken(BinaryWriter w, int number, byte severity, string message) => Token(w, 0xAA, t =>
    {
        t.Write(number);
        t.Write((byte)1);
        t.Write(severity);
        t.Write((ushort)message.Length);
        t.Write(Encoding.Unicode.GetBytes(message));
        BVarChar(t, "127.0.0.1");
        BVarChar(t, "");
        t.Write(1);
    });

    static void DoneToken(BinaryWriter w, byte token, ushort status, ushort command, long rows)
    {
        w.Write(token);
        w.Write(status);
        w.Write(command);
        w.Write(rows);
    }
}
