// SQL Server stand-in: a small working replacement for the SQL Server that this program's data
// parts talk to. It speaks as much of the TDS protocol as their SqlClient calls need (PRELOGIN
// without encryption, LOGIN7, SQL batches, RPC of sp_executesql and of stored procedures) and runs
// the SQL on an in-memory SQLite database loaded from database/Northwind.sql. Every login is
// accepted. It is not SQL Server: no security, no transactions, only the T-SQL its callers send.
// Usage: SqlServer [port] [script]   (defaults: 1433 and database/Northwind.sql)
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

int port = args.Length > 0 ? int.Parse(args[0]) : 1433;
var database = new Database(File.ReadAllText(args.Length > 1 ? args[1] : "database/Northwind.sql"));
foreach (var address in new[] { IPAddress.Loopback, IPAddress.IPv6Loopback })
{
    var listener = new TcpListener(address, port);
    listener.Start();
    new Thread(() =>
    {
        while (true)
        {
            var client = listener.AcceptTcpClient();
            new Thread(() => new Session(client, database).Run()) { IsBackground = true }.Start();
        }
    }).Start();
}
Console.WriteLine($"SQL Server stand-in listening on localhost:{port}");

/// <summary>The SQLite database and the stored procedures of the script.</summary>
class Database
{
    /// <summary>
    /// The data lives in an in-memory SQLite database loaded from the script at start, so every
    /// change is lost when the process ends, whereas SQL Server keeps its data.
    /// </summary>
    readonly SqliteConnection connection = new("Data Source=:memory:");
    readonly Dictionary<string, string> procedures = new(StringComparer.OrdinalIgnoreCase);

    public Database(string script)
    {
        connection.Open();
        foreach (var batch in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
        {
            var procedure = Regex.Match(batch, @"^\s*CREATE\s+PROC(?:EDURE)?\s+\[?(\w+)\]?.*?\bAS\b(.*)$",
                RegexOptions.Singleline | RegexOptions.IgnoreCase);
            if (procedure.Success)
                procedures[procedure.Groups[1].Value] = procedure.Groups[2].Value;
            else if (batch.Trim().Length > 0)
                Run(batch, new Dictionary<string, object?>(), (_, _) => { });
        }
    }

    public string Procedure(string name) =>
        procedures.TryGetValue(name.Split('.').Last().Trim('[', ']'), out var body) ? body
            : throw new InvalidOperationException($"Could not find stored procedure '{name}'.");

    /// <summary>
    /// Runs the SQL with the parameters bound by name, hands each result set to onResult and
    /// returns the number of rows changed. T-SQL that SQLite lacks is adapted first: N'...'
    /// literals lose their N and a + beside a string literal becomes ||.
    /// </summary>
    public int Run(string sql, Dictionary<string, object?> parameters, Action<Column[], List<object?[]>> onResult)
    {
        sql = Regex.Replace(Regex.Replace(sql, @"\bN'", "'"), @"'\s*\+|\+\s*'", m => m.Value[0] == '\'' ? "' ||" : "|| '");
        // A single lock around the one connection makes statements from all sessions run one after
        // another, where SQL Server runs sessions concurrently.
        lock (connection)
        {
            using var command = new SqliteCommand(sql, connection);
            foreach (var (name, value) in parameters)
                command.Parameters.AddWithValue("@" + name.TrimStart('@'), value is decimal d ? (double)d : value ?? DBNull.Value);
            using var reader = command.ExecuteReader();
            do
            {
                if (reader.FieldCount == 0) continue;
                var declared = Enumerable.Range(0, reader.FieldCount).Select(reader.GetDataTypeName).ToArray();
                var rows = new List<object?[]>();
                while (reader.Read())
                    rows.Add(Enumerable.Range(0, reader.FieldCount).Select(i => reader.IsDBNull(i) ? null : reader.GetValue(i)).ToArray());
                var columns = Enumerable.Range(0, reader.FieldCount)
                    .Select(i => new Column(reader.GetName(i), Column.KindOf(declared[i], rows.Select(r => r[i])))).ToArray();
                onResult(columns, rows);
            } while (reader.NextResult());
            return reader.RecordsAffected;
        }
    }
}

/// <summary>A result column and its SQL Server type: int, bigint, bit, float, money, datetime or nvarchar.</summary>
record Column(string Name, string Kind)
{
    /// <summary>The type from the declared column type, else from the values.</summary>
    public static string KindOf(string declared, IEnumerable<object?> values)
    {
        switch (declared.Split('(')[0].Trim().ToUpperInvariant())
        {
            case "INT": case "SMALLINT": case "TINYINT": return "int";
            case "BIGINT": return "bigint";
            case "BIT": return "bit";
            case "FLOAT": case "REAL": return "float";
            // DECIMAL and NUMERIC columns go out as money with four decimal places, where SQL
            // Server sends them as decimal with their own precision and scale.
            case "MONEY": case "SMALLMONEY": case "DECIMAL": case "NUMERIC": return "money";
            case "DATETIME": case "DATE": case "SMALLDATETIME": return "datetime";
            case var text when text.Contains("CHAR") || text.Contains("TEXT"): return "nvarchar";
        }
        var present = values.Where(v => v != null).ToList();
        if (present.Count == 0 || present.Any(v => v is string or byte[])) return "nvarchar";
        if (present.Any(v => v is double)) return "float";
        return present.All(v => (long)v! is >= int.MinValue and <= int.MaxValue) ? "int" : "bigint";
    }
}

/// <summary>One client connection: reads its requests and writes the TDS replies.</summary>
class Session(TcpClient client, Database database)
{
    const byte Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;
    static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34];
    static readonly DateTime Epoch = new(1900, 1, 1);
    readonly Stream stream = client.GetStream();
    int packetSize = 4096;

    public void Run()
    {
        try
        {
            while (true)
            {
                var (type, message) = Receive();
                var reply = new BinaryWriter(new MemoryStream(), Encoding.Unicode);
                switch (type)
                {
                    case 0x12: PreLogin(reply); break;
                    case 0x10: Login(new BinaryReader(new MemoryStream(message)), reply); break;
                    case 0x01: Batch(message, reply); break;
                    case 0x03: Rpc(new BinaryReader(new MemoryStream(message), Encoding.Unicode), reply); break;
                    case 0x06: WriteDone(reply, Done, 0x20, 0); break;
                    // Message types not matched above get a bare DONE and nothing more, where SQL
                    // Server would act on them or answer with an error.
                    default: WriteDone(reply, Done, 0, 0); break;
                }
                Send(((MemoryStream)reply.BaseStream).ToArray());
            }
        }
        catch (EndOfStreamException) { }
        catch (IOException) { }
        finally { client.Close(); }
    }

    (byte type, byte[] message) Receive()
    {
        var message = new MemoryStream();
        byte[] header = new byte[8];
        do
        {
            stream.ReadExactly(header);
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            stream.ReadExactly(body);
            message.Write(body);
        } while ((header[1] & 0x01) == 0);
        return (header[0], message.ToArray());
    }

    /// <summary>Sends a reply as tabular-result packets of the negotiated size.</summary>
    void Send(byte[] data)
    {
        int offset = 0, id = 1;
        do
        {
            int length = Math.Min(packetSize - 8, data.Length - offset);
            bool last = offset + length == data.Length;
            stream.Write([0x04, (byte)(last ? 1 : 0), (byte)((length + 8) >> 8), (byte)(length + 8), 0, 0, (byte)id++, 0]);
            stream.Write(data, offset, length);
            offset += length;
        } while (offset < data.Length);
    }

    /// <summary>Answers with the server version, no encryption, no instance and no MARS.</summary>
    static void PreLogin(BinaryWriter reply)
    {
        byte[][] options = [[11, 0, 0, 0, 0, 0], [0x02], [0], [], [0]];
        int offset = options.Length * 5 + 1;
        for (int i = 0; i < options.Length; i++)
        {
            reply.Write([(byte)i, (byte)(offset >> 8), (byte)offset, 0, (byte)options[i].Length]);
            offset += options[i].Length;
        }
        reply.Write((byte)0xFF);
        foreach (var option in options) reply.Write(option);
    }

    /// <summary>Accepts any login: LOGINACK, the database, the collation and the packet size asked for.</summary>
    void Login(BinaryReader login, BinaryWriter reply)
    {
        // The login name and password are never read, so every login succeeds, unlike SQL Server,
        // which checks them.
        login.BaseStream.Position = 8;
        packetSize = login.ReadInt32() is int asked and >= 512 ? asked : packetSize;
        login.BaseStream.Position = 68;
        int at = login.ReadUInt16(), length = login.ReadUInt16();
        string name = Encoding.Unicode.GetString(((MemoryStream)login.BaseStream).ToArray(), at, length * 2);
        // When the login names no database, the session reports Northwind, where SQL Server would
        // use the login's default database.
        WriteEnvChange(reply, 1, name.Length > 0 ? name : "Northwind", "master");
        reply.Write([0xE3, 8, 0, 7, 5, .. Collation, 0]);
        WriteEnvChange(reply, 4, packetSize.ToString(), "4096");
        const string program = "SQL Server stand-in";
        reply.Write((byte)0xAD);
        reply.Write((ushort)(10 + program.Length * 2));
        reply.Write([1, 0x74, 0x00, 0x00, 0x04]);
        WriteBVarChar(reply, program);
        reply.Write([11, 0, 0, 0]);
        WriteDone(reply, Done, 0, 0);
    }

    void Batch(byte[] message, BinaryWriter reply)
    {
        int headers = BitConverter.ToInt32(message, 0);
        Execute(Encoding.Unicode.GetString(message, headers, message.Length - headers), new(), reply, false);
    }

    /// <summary>Runs sp_executesql (by id 10 or by name) or a stored procedure of the script.</summary>
    void Rpc(BinaryReader request, BinaryWriter reply)
    {
        request.BaseStream.Position = request.ReadInt32();
        int nameLength = request.ReadUInt16();
        // Among the numbered system procedures, only sp_executesql is known; any other number is
        // named ? and fails as an unknown procedure, whereas SQL Server runs it.
        string name = nameLength == 0xFFFF ? (request.ReadUInt16() == 10 ? "sp_executesql" : "?")
            : new string(request.ReadChars(nameLength));
        request.ReadUInt16();
        var values = new List<(string name, object? value)>();
        while (request.BaseStream.Position < request.BaseStream.Length)
        {
            int parameterLength = request.ReadByte();
            if (parameterLength is 0x80 or 0xFF) break;
            string parameter = new string(request.ReadChars(parameterLength));
            request.ReadByte();
            values.Add((parameter, ReadValue(request)));
        }
        try
        {
            bool executeSql = name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase);
            string sql = executeSql ? (string)values[0].value! : database.Procedure(name);
            var parameters = values.Skip(executeSql ? 2 : 0).ToDictionary(v => v.name, v => v.value);
            Execute(sql, parameters, reply, true);
        }
        catch (Exception e)
        {
            WriteError(reply, e.Message);
            WriteDone(reply, DoneProc, 0x02, 0);
        }
    }

    /// <summary>Writes each result set, then the count of changed rows and the end of the request.</summary>
    void Execute(string sql, Dictionary<string, object?> parameters, BinaryWriter reply, bool procedure)
    {
        byte inner = procedure ? DoneInProc : Done;
        try
        {
            bool results = false;
            int changed = database.Run(sql, parameters, (columns, rows) =>
            {
                results = true;
                WriteResult(reply, columns, rows);
                WriteDone(reply, inner, 0x11, rows.Count);
            });
            if (!results && changed >= 0) WriteDone(reply, inner, 0x11, changed);
            if (procedure)
            {
                reply.Write((byte)0x79);
                // The return status is always 0, whatever the procedure did; SQL Server returns
                // the procedure's RETURN value.
                reply.Write(0);
                WriteDone(reply, DoneProc, 0, 0);
            }
            else WriteDone(reply, Done, 0, 0);
        }
        catch (Exception e)
        {
            WriteError(reply, e.Message);
            WriteDone(reply, procedure ? DoneProc : Done, 0x02, 0);
        }
    }

    /// <summary>Reads a parameter's TYPE_INFO and value as the client sends them.</summary>
    static object? ReadValue(BinaryReader request)
    {
        byte type = request.ReadByte();
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F:
            {
                request.ReadByte();
                byte[] v = request.ReadBytes(request.ReadByte());
                if (v.Length == 0) return null;
                return (type, v.Length) switch
                {
                    (0x26, 1) => v[0],
                    (0x26, 2) => BitConverter.ToInt16(v),
                    (0x26, 4) => BitConverter.ToInt32(v),
                    (0x26, _) => BitConverter.ToInt64(v),
                    (0x68, _) => v[0] != 0,
                    (0x6D, 4) => BitConverter.ToSingle(v),
                    (0x6D, _) => BitConverter.ToDouble(v),
                    (0x6E, 4) => BitConverter.ToInt32(v) / 10000m,
                    (0x6E, _) => ((long)BitConverter.ToInt32(v, 0) << 32 | BitConverter.ToUInt32(v, 4)) / 10000m,
                    (_, 4) => Epoch.AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2)),
                    _ => Epoch.AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) * 10 / 3.0)),
                };
            }
            case 0x6A: case 0x6C:
            {
                request.ReadByte();
                request.ReadByte();
                byte scale = request.ReadByte();
                int length = request.ReadByte();
                if (length == 0) return null;
                bool positive = request.ReadByte() == 1;
                var magnitude = (decimal)new BigInteger(request.ReadBytes(length - 1), isUnsigned: true) / (decimal)Math.Pow(10, scale);
                return positive ? magnitude : -magnitude;
            }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF:
            {
                int maxLength = request.ReadUInt16();
                request.ReadBytes(5);
                byte[] data;
                if (maxLength == 0xFFFF)
                {
                    if (request.ReadUInt64() == ulong.MaxValue) return null;
                    var chunks = new MemoryStream();
                    for (int chunk; (chunk = request.ReadInt32()) != 0;) chunks.Write(request.ReadBytes(chunk));
                    data = chunks.ToArray();
                }
                else
                {
                    int length = request.ReadUInt16();
                    if (length == 0xFFFF) return null;
                    data = request.ReadBytes(length);
                }
                return type >= 0xE7 ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
            }
            default: throw new NotSupportedException($"Parameter type 0x{type:X2} is not supported by the stand-in.");
        }
    }

    static void WriteResult(BinaryWriter reply, Column[] columns, List<object?[]> rows)
    {
        reply.Write((byte)0x81);
        reply.Write((ushort)columns.Length);
        foreach (var column in columns)
        {
            reply.Write(0);
            reply.Write((ushort)0x0001);
            byte[] typeInfo = column.Kind switch
            {
                "int" => [0x26, 4], "bigint" => [0x26, 8], "bit" => [0x68, 1], "float" => [0x6D, 8],
                "money" => [0x6E, 8], "datetime" => [0x6F, 8], _ => [0xE7, 0x40, 0x1F, .. Collation],
            };
            reply.Write(typeInfo);
            WriteBVarChar(reply, column.Name);
        }
        foreach (var row in rows)
        {
            reply.Write((byte)0xD1);
            for (int i = 0; i < columns.Length; i++)
            {
                object? value = row[i];
                string kind = columns[i].Kind;
                if (value == null) { if (kind == "nvarchar") reply.Write((ushort)0xFFFF); else reply.Write((byte)0); continue; }
                switch (kind)
                {
                    case "int": reply.Write((byte)4); reply.Write(Convert.ToInt32(value, CultureInfo.InvariantCulture)); break;
                    case "bigint": reply.Write((byte)8); reply.Write(Convert.ToInt64(value, CultureInfo.InvariantCulture)); break;
                    case "bit": reply.Write((byte)1); reply.Write((byte)(Convert.ToInt64(value, CultureInfo.InvariantCulture) != 0 ? 1 : 0)); break;
                    case "float": reply.Write((byte)8); reply.Write(Convert.ToDouble(value, CultureInfo.InvariantCulture)); break;
                    case "money":
                        long money = (long)Math.Round(Convert.ToDecimal(value, CultureInfo.InvariantCulture) * 10000);
                        reply.Write((byte)8); reply.Write((int)(money >> 32)); reply.Write((uint)money);
                        break;
                    case "datetime":
                        var date = DateTime.Parse(Convert.ToString(value, CultureInfo.InvariantCulture)!, CultureInfo.InvariantCulture);
                        reply.Write((byte)8); reply.Write((date.Date - Epoch).Days);
                        reply.Write((uint)Math.Round(date.TimeOfDay.TotalMilliseconds * 0.3));
                        break;
                    default:
                        var text = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)!);
                        reply.Write((ushort)text.Length); reply.Write(text);
                        break;
                }
            }
        }
    }

    static void WriteDone(BinaryWriter reply, byte token, ushort status, long count)
    {
        reply.Write(token);
        reply.Write(status);
        reply.Write((ushort)0);
        reply.Write(count);
    }

    static void WriteError(BinaryWriter reply, string message)
    {
        reply.Write((byte)0xAA);
        reply.Write((ushort)(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 1 + 4));
        // Every error goes out with number 50000, state 1 and severity 16, whatever SQLite
        // reported, so clients cannot tell errors apart by number as they can with SQL Server.
        reply.Write(50000);
        reply.Write([1, 16]);
        reply.Write((ushort)message.Length);
        reply.Write(Encoding.Unicode.GetBytes(message));
        reply.Write([0, 0]);
        reply.Write(1);
    }

    static void WriteEnvChange(BinaryWriter reply, byte type, string now, string before)
    {
        reply.Write((byte)0xE3);
        reply.Write((ushort)(3 + (now.Length + before.Length) * 2));
        reply.Write(type);
        WriteBVarChar(reply, now);
        WriteBVarChar(reply, before);
    }

    static void WriteBVarChar(BinaryWriter reply, string text)
    {
        reply.Write((byte)text.Length);
        reply.Write(Encoding.Unicode.GetBytes(text));
    }
}
