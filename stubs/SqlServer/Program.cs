// Stand-in for Microsoft SQL Server that serves the T-SQL this project sends. It speaks TDS 7.4 as far
// as Mono's System.Data.SqlClient needs and hands every statement to SQLite: no canned answers, every
// result is what SQLite computes from the stored rows.
// Usage: SqlServer [port] [sqlite file]   (port 1433 and an in-memory database by default)
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

int port = 1433;
string file = ":memory:";
foreach (var arg in args)
    if (int.TryParse(arg, out var p)) port = p; else file = arg;
var culture = CultureInfo.InvariantCulture;
byte[] collation = [0x09, 0x04, 0xD0, 0x00, 0x34];
// PRELOGIN answer: VERSION 11.0, ENCRYPTION not supported, INSTOPT 0, MARS off.
byte[] preLogin = [0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF, 11, 0, 0x0C, 0x38, 0, 0, 2, 0, 0];
// T-SQL that SQLite spells otherwise; SELECT TOP and rowversion columns are handled in Translate.
(string, string)[] rules =
[
    (@"\[dbo\]\.|\bdbo\.", ""),
    (@"\(MAX\)", ""),
    (@"\S+\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER PRIMARY KEY AUTOINCREMENT"),
    (@"PRIMARY\s+KEY\s+CLUSTERED", "UNIQUE"),
    (@"\bWITH\s*\([^)]*\)|\bON\s+\[PRIMARY\]", ""),
    (@"CONVERT\s*\(\s*DATETIME\s*,\s*('[^']*')\s*,\s*\d+\s*\)", "$1"),
    (@"INFORMATION_SCHEMA\.TABLES", "(SELECT NULL AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table')"),
];

var db = new SqliteConnection("Data Source=" + file);
db.Open();
new SqliteCommand("CREATE TABLE IF NOT EXISTS __rowversion (v INTEGER); INSERT INTO __rowversion SELECT 0 WHERE NOT EXISTS (SELECT * FROM __rowversion)", db).ExecuteNonQuery();
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}, data in {file}");
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(() => Serve(client)) { IsBackground = true }.Start();
}

void Serve(TcpClient client)
{
    using var stream = client.GetStream();
    try
    {
        while (true)
        {
            var (type, msg) = Receive(stream);
            var w = new BinaryWriter(new MemoryStream());
            switch (type)
            {
                case 0x12: w.Write(preLogin); break;
                // Login reads only the database name; user name and password are never checked, so
                // any login succeeds, unlike SQL Server, which rejects a login it cannot
                // authenticate.
                case 0x10: Login(w, msg); break;
                case 0x01: Execute(w, Encoding.Unicode.GetString(msg, BitConverter.ToInt32(msg), msg.Length - BitConverter.ToInt32(msg)), [], false); break;
                case 0x03: Rpc(w, msg); break;
                case 0x06: Done(w, 0xFD, 0x20, 0, 0); break;
                // Packet types not handled above, such as transaction manager requests (type
                // 0x0E), end the connection here, while SQL Server answers them.
                default: Console.Error.WriteLine("unsupported packet type " + type); return;
            }
            Send(stream, ((MemoryStream)w.BaseStream).ToArray());
        }
    }
    catch (Exception e)
    {
        if (e is not IOException) Console.Error.WriteLine(e);
    }
}

(int, byte[]) Receive(Stream s)
{
    var msg = new MemoryStream();
    while (true)
    {
        var header = new byte[8];
        s.ReadExactly(header);
        var body = new byte[(header[2] << 8 | header[3]) - 8];
        s.ReadExactly(body);
        msg.Write(body);
        if ((header[1] & 1) != 0) return (header[0], msg.ToArray());
    }
}

void Send(Stream s, byte[] data)
{
    int offset = 0, id = 1;
    do
    {
        int n = Math.Min(4088, data.Length - offset);
        s.Write([4, (byte)(offset + n == data.Length ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, (byte)id++, 0]);
        s.Write(data, offset, n);
        offset += n;
    } while (offset < data.Length);
}

void Login(BinaryWriter w, byte[] msg)
{
    var database = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2);
    Tok(w, 0xAD, [1, 0x74, 0, 0, 4, .. B("SQL Server stand-in"), 11, 0, 0x0C, 0x38]);
    Tok(w, 0xE3, [1, .. B(database), .. B("master")]);
    Tok(w, 0xE3, [7, 5, .. collation, 0]);
    Tok(w, 0xE3, [4, .. B("4096"), .. B("4096")]);
    Done(w, 0xFD, 0, 0, 0);
}

// sp_executesql: the statement, the parameters' declarations, then the parameters.
void Rpc(BinaryWriter w, byte[] msg)
{
    var r = new BinaryReader(new MemoryStream(msg));
    r.ReadBytes(r.ReadInt32() - 4);
    int nameLength = r.ReadUInt16();
    r.ReadBytes(nameLength == 0xFFFF ? 4 : nameLength * 2 + 2);
    var values = new List<(string, object)>();
    while (r.BaseStream.Position < msg.Length)
    {
        var name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
        r.ReadByte();
        values.Add((name, Value(r)));
    }
    Execute(w, (string)values[0].Item2, values.Skip(2), true);
}

object Value(BinaryReader r)
{
    byte type = r.ReadByte();
    if (type is 0xE7 or 0xA5)
    {
        int max = r.ReadUInt16();
        if (type == 0xE7) r.ReadBytes(5);
        var data = new MemoryStream();
        if (max == 0xFFFF)
        {
            if (r.ReadUInt64() == ulong.MaxValue) return DBNull.Value;
            for (int n; (n = r.ReadInt32()) > 0;) data.Write(r.ReadBytes(n));
        }
        else
        {
            int n = r.ReadUInt16();
            if (n == 0xFFFF) return DBNull.Value;
            data.Write(r.ReadBytes(n));
        }
        return type == 0xE7 ? Encoding.Unicode.GetString(data.ToArray()) : data.ToArray();
    }
    r.ReadByte();
    int scale = type is 0x6A or 0x6C ? r.ReadBytes(2)[1] : 0;
    int length = r.ReadByte();
    if (length == 0) return DBNull.Value;
    var b = r.ReadBytes(length);
    // Decimal parameters are turned into double here, so values beyond about 15 significant digits
    // are rounded, unlike SQL Server's exact decimal; datetime parameters are passed on as text.
    return type switch
    {
        0x26 => length switch { 1 => b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) },
        0x68 => b[0],
        0x6D => length == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b),
        0x6F => new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b)).AddTicks(BitConverter.ToUInt32(b, 4) * 100000L / 3).ToString("yyyy-MM-dd HH:mm:ss.FFF", culture),
        0x6A or 0x6C => (b[0] == 1 ? 1 : -1) * (double)new BigInteger(b.AsSpan(1), true) / Math.Pow(10, scale),
        _ => throw new NotSupportedException("parameter type " + type),
    };
}

void Execute(BinaryWriter w, string sql, IEnumerable<(string, object)> parameters, bool rpc)
{
    int status = 0;
    byte done = (byte)(rpc ? 0xFF : 0xFD);
    // All clients share the one SQLite connection, so batches run one at a time and transaction
    // state is not kept per session as it is in SQL Server.
    lock (db)
        try
        {
            foreach (var statement in Translate(sql))
            {
                using var cmd = new SqliteCommand(statement, db);
                foreach (var (name, value) in parameters) cmd.Parameters.AddWithValue(name, value);
                using var reader = cmd.ExecuteReader();
                if (reader.FieldCount > 0) Done(w, done, 0x11, 0xC1, Rows(w, reader));
                else if (Regex.IsMatch(statement, @"^\s*(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase)) Done(w, done, 0x11, 0, reader.RecordsAffected);
                else Done(w, done, 0x01, 0, 0);
            }
        }
        catch (Exception e)
        {
            Console.Error.WriteLine($"{e.Message}: {sql}");
            // Every failed statement reports error number 50000, severity 16 and SQLite's message,
            // whereas SQL Server sends the number and text of the specific error, such as 2627 for
            // a duplicate primary key.
            Tok(w, 0xAA, [.. BitConverter.GetBytes(50000), 1, 16, .. BitConverter.GetBytes((ushort)e.Message.Length), .. Encoding.Unicode.GetBytes(e.Message), .. B("stand-in"), .. B(""), .. BitConverter.GetBytes(1)]);
            status = 0x02;
        }
    Done(w, (byte)(rpc ? 0xFE : 0xFD), status, 0, 0);
}

List<string> Translate(string sql)
{
    var result = new List<string>();
    foreach (var part in Regex.Split(sql, ";(?=(?:[^']*'[^']*')*[^']*$)"))
    {
        var s = part;
        foreach (var (pattern, replacement) in rules) s = Regex.Replace(s, pattern, replacement, RegexOptions.IgnoreCase);
        var top = Regex.Match(s, @"\bSELECT\s+TOP\s*(?:\(\s*([^)\s]+)\s*\)|(\d+))", RegexOptions.IgnoreCase);
        if (top.Success)
        {
            // LIMIT closes the SELECT: at the end of the statement, or of the subquery that the SELECT opens.
            var (from, end) = (top.Index + top.Length, s.Length);
            if (Regex.IsMatch(s[..top.Index], @"\(\s*$"))
                for (int i = from, depth = 0; i < s.Length; i++)
                    if (s[i] == '(') depth++;
                    else if (s[i] == ')' && depth-- == 0) { end = i; break; }
            s = s[..top.Index] + "SELECT " + s[from..end].TrimEnd() + " LIMIT " + top.Groups[1].Value + top.Groups[2].Value + s[end..];
        }
        if (s.Trim() != "") result.Add(s);
        // A rowversion column takes a new value, greater than every earlier one, at each insert and update.
        var rv = Regex.Match(s, @"CREATE\s+TABLE\s+\[?(\w+)\]?[\s\S]*?\[?(\w+)\]?\s+\[?(rowversion|timestamp)\b", RegexOptions.IgnoreCase);
        if (!rv.Success) continue;
        var (t, c) = (rv.Groups[1].Value, rv.Groups[2].Value);
        var set = $"UPDATE __rowversion SET v = v + 1; UPDATE [{t}] SET [{c}] = (SELECT unhex(printf('%016X', v)) FROM __rowversion) WHERE rowid = NEW.rowid;";
        result.Add($"CREATE TRIGGER [{t}_rv_insert] AFTER INSERT ON [{t}] BEGIN {set} END");
        result.Add($"CREATE TRIGGER [{t}_rv_update] AFTER UPDATE ON [{t}] WHEN NEW.[{c}] IS OLD.[{c}] BEGIN {set} END");
    }
    return result;
}

// COLMETADATA and ROW tokens, typed from the columns' declared types, an expression's from its values.
long Rows(BinaryWriter w, SqliteDataReader reader)
{
    var rows = new List<object[]>();
    var decls = new string[reader.FieldCount];
    while (reader.Read())
    {
        var row = new object[reader.FieldCount];
        reader.GetValues(row);
        rows.Add(row);
        // The type name of a column with no declared type is that of the value under the reader.
        for (int i = 0; i < row.Length; i++)
            if (decls[i] == null && row[i] is not DBNull) decls[i] = reader.GetDataTypeName(i).ToLowerInvariant();
    }
    var infos = new byte[reader.FieldCount][];
    var writers = new Action<BinaryWriter, object>[reader.FieldCount];
    w.Write((byte)0x81);
    w.Write((ushort)reader.FieldCount);
    for (int i = 0; i < reader.FieldCount; i++)
    {
        (infos[i], writers[i]) = Column(decls[i] ?? reader.GetDataTypeName(i).ToLowerInvariant(), rows.Select(row => row[i]).Where(v => v is not DBNull).ToList());
        w.Write(0);
        w.Write((ushort)1);
        w.Write(infos[i]);
        w.Write(B(reader.GetName(i)));
    }
    foreach (var row in rows)
    {
        w.Write((byte)0xD1);
        for (int i = 0; i < row.Length; i++)
            if (row[i] is DBNull && infos[i][0] is not (0xE7 or 0xA5)) w.Write((byte)0); else writers[i](w, row[i]);
    }
    return rows.Count;
}

(byte[], Action<BinaryWriter, object>) Column(string decl, List<object> values)
{
    bool Has(params string[] names) => names.Any(decl.Contains);
    if (Has("rowversion", "timestamp", "binary", "blob"))
        return ([0xA5, 0xFF, 0xFF], Plp);
    if (Has("date"))
        return ([0x6F, 8], (w, v) =>
        {
            var d = DateTime.Parse(Convert.ToString(v, culture), culture);
            w.Write((byte)8);
            w.Write((d.Date - new DateTime(1900, 1, 1)).Days);
            w.Write((uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3));
        });
    if (Has("dec", "num", "money"))
    {
        int scale = values.Select(v => decimal.GetBits(Convert.ToDecimal(v, culture))[3] >> 16 & 0xFF).DefaultIfEmpty(0).Max();
        return ([0x6A, 17, 38, (byte)scale], (w, v) =>
        {
            var d = Convert.ToDecimal(v, culture);
            var magnitude = new byte[16];
            new BigInteger(Math.Abs(d) * (decimal)Math.Pow(10, scale)).ToByteArray().CopyTo(magnitude, 0);
            w.Write((byte)17);
            w.Write((byte)(d < 0 ? 0 : 1));
            w.Write(magnitude);
        });
    }
    if (Has("float", "real", "double"))
        return ([0x6D, 8], (w, v) => { w.Write((byte)8); w.Write(Convert.ToDouble(v, culture)); });
    if (Has("int"))
    {
        int size = Has("big") ? 8 : Has("small", "tiny") ? 2 : values.All(v => Convert.ToInt64(v, culture) is >= int.MinValue and <= int.MaxValue) ? 4 : 8;
        return ([0x26, (byte)size], (w, v) => { w.Write((byte)size); w.Write(BitConverter.GetBytes(Convert.ToInt64(v, culture)), 0, size); });
    }
    return ([0xE7, 0xFF, 0xFF, .. collation], (w, v) => Plp(w, v is DBNull ? v : Encoding.Unicode.GetBytes(Convert.ToString(v, culture))));
}

// A value of a (MAX) type: its length, one chunk and the terminator.
void Plp(BinaryWriter w, object v)
{
    if (v is not byte[] data) { w.Write(ulong.MaxValue); return; }
    w.Write((ulong)data.Length);
    if (data.Length > 0) { w.Write(data.Length); w.Write(data); }
    w.Write(0);
}

byte[] B(string s) => [(byte)s.Length, .. Encoding.Unicode.GetBytes(s)];

void Tok(BinaryWriter w, byte token, byte[] body)
{
    w.Write(token);
    w.Write((ushort)body.Length);
    w.Write(body);
}

void Done(BinaryWriter w, byte token, int status, int command, long count)
{
    w.Write(token);
    w.Write((ushort)status);
    w.Write((ushort)command);
    w.Write(count);
}
