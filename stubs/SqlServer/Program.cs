// Stands in for SQL Server: serves on 127.0.0.1 the TDS subset that System.Data.SqlClient sends
// (prelogin, login, SQL batches, sp_executesql and stored procedure RPCs) and runs the SQL on SQLite.
// Usage: SqlServer <port> <dbfile>. schema.sql is applied to a database without tables; stored
// procedures are rows of the table procedures (name, body), the body being SQLite SQL over @parameters.
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using SQLitePCL;

var U = Encoding.Unicode;
var db = new SqliteConnection("Data Source=" + args[1]);
db.Open();
var init = db.CreateCommand();
init.CommandText = "SELECT count(*) FROM sqlite_master";
if ((long)init.ExecuteScalar() == 0)
{
    init.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql"));
    init.ExecuteNonQuery();
}
var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{args[0]}, database {args[1]}");
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(() => Serve(client)).Start();
}

void Serve(TcpClient c)
{
    using var s = c.GetStream();
    try
    {
        for (byte k = 1; ; )
        {
            var h = new byte[8];
            var m = new MemoryStream();
            int st = 0;
            do
            {
                s.ReadExactly(h);
                st |= h[1];
                var b = new byte[(h[2] << 8 | h[3]) - 8];
                s.ReadExactly(b);
                m.Write(b);
            } while ((h[1] & 1) == 0);
            var p = m.ToArray();
            var o = new MemoryStream();
            var w = new BinaryWriter(o);
            if (h[0] == 18) // PRELOGIN: version 11.0, encryption not supported
                w.Write(new byte[] { 0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 11, 0, 0, 0, 0, 0, 2 });
            else if (h[0] == 16)
                Login(p, w);
            else
                Request(h[0] == 3, st, p, w, o);
            var d = o.ToArray();
            int i = 0;
            do
            {
                int n = Math.Min(4088, d.Length - i);
                s.Write(new byte[] { 4, (byte)(i + n < d.Length ? 0 : 1), (byte)(n + 8 >> 8), (byte)(n + 8), 0, 0, k++, 0 });
                s.Write(d, i, n);
                i += n;
            } while (i < d.Length);
        }
    }
    catch { }
}

// LOGIN7 is accepted as it comes: ENVCHANGE database, collation, packet size; LOGINACK TDS 7.4; DONE.
void Login(byte[] p, BinaryWriter w)
{
    string name = U.GetString(p, BitConverter.ToUInt16(p, 68), BitConverter.ToUInt16(p, 70) * 2);
    Tok(w, 0xE3, x => { x.Write((byte)1); B(x, name); B(x, "master"); });
    Tok(w, 0xE3, x => x.Write(new byte[] { 7, 5, 9, 4, 0xD0, 0, 0x34, 0 }));
    Tok(w, 0xE3, x => { x.Write((byte)4); B(x, "4096"); B(x, "4096"); });
    Tok(w, 0xAD, x => { x.Write(new byte[] { 1, 0x74, 0, 0, 4 }); B(x, "SqlServer stand-in"); x.Write(11); });
    Done(w, 0xFD, 0, 0, 0);
}

// SQL batch, or RPC: sp_executesql (statement, declarations, parameters) or a procedure by name.
void Request(bool rpc, int st, byte[] p, BinaryWriter w, MemoryStream o)
{
    if ((st & 8) != 0) // RESETCONNECTION: nothing to reset, acknowledged
        Tok(w, 0xE3, x => x.Write(new byte[] { 18, 0, 0 }));
    long at = o.Position;
    int done = rpc ? 0xFE : 0xFD;
    try
    {
        var r = new BinaryReader(new MemoryStream(p));
        r.BaseStream.Position = r.ReadInt32();
        lock (db)
            if (!rpc)
                Run(U.GetString(p, (int)r.BaseStream.Position, p.Length - (int)r.BaseStream.Position), new(), w, 0xFD);
            else
            {
                int n = r.ReadUInt16();
                string name = n == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : S(r, n), sql;
                r.ReadUInt16();
                var ps = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                var values = new List<object>();
                while (r.BaseStream.Position < p.Length && (n = r.ReadByte()) < 0x80)
                {
                    var pn = S(r, n);
                    r.ReadByte();
                    values.Add(ps[pn] = Value(r));
                }
                if (name == "sp_executesql")
                    sql = (string)values[0];
                else
                {
                    name = name.Split('.')[^1].Trim('[', ']');
                    using var q = db.CreateCommand();
                    q.CommandText = "SELECT body FROM procedures WHERE name = $n COLLATE NOCASE";
                    q.Parameters.AddWithValue("$n", name);
                    sql = q.ExecuteScalar() as string ?? throw new Exception($"Could not find stored procedure '{name}'.") { HResult = 2812 };
                }
                Run(sql, ps, w, 0xFF);
                w.Write((byte)0x79);
                w.Write(0);
            }
        Done(w, done, 0, 0, 0);
    }
    catch (Exception e)
    {
        o.SetLength(at);
        Tok(w, 0xAA, x =>
        {
            x.Write(e.HResult > 0 ? e.HResult : 50000);
            x.Write(new byte[] { 1, 16 });
            x.Write((short)e.Message.Length);
            x.Write(U.GetBytes(e.Message));
            B(x, "SqlServer");
            B(x, "");
            x.Write(1);
        });
        Done(w, done, 2, 0, 0);
    }
}

// Runs each statement; rows go out typed by the declared column type, else by their values.
void Run(string sql, Dictionary<string, object> ps, BinaryWriter w, int done)
{
    sql = Translate(sql);
    var h = db.Handle;
    while (true)
    {
        Check(raw.sqlite3_prepare_v2(h, sql, out var st, out sql));
        if (st == null || st.IsInvalid)
            break;
        using (st)
        {
            for (int i = 1; i <= raw.sqlite3_bind_parameter_count(st); i++)
                if (ps.TryGetValue(raw.sqlite3_bind_parameter_name(st, i).utf8_to_string(), out var v))
                    _ = v switch
                    {
                        string t => raw.sqlite3_bind_text(st, i, t),
                        byte[] b => raw.sqlite3_bind_blob(st, i, b),
                        double f => raw.sqlite3_bind_double(st, i, f),
                        long l => raw.sqlite3_bind_int64(st, i, l),
                        _ => 0
                    };
            int nc = raw.sqlite3_column_count(st), rc;
            long changes = raw.sqlite3_total_changes(h);
            var rows = new List<object[]>();
            while ((rc = raw.sqlite3_step(st)) == 100)
                rows.Add(Enumerable.Range(0, nc).Select(i => raw.sqlite3_column_type(st, i) switch
                {
                    1 => (object)raw.sqlite3_column_int64(st, i),
                    2 => raw.sqlite3_column_double(st, i),
                    3 => raw.sqlite3_column_text(st, i).utf8_to_string(),
                    4 => raw.sqlite3_column_blob(st, i).ToArray(),
                    _ => null
                }).ToArray());
            Check(rc == 101 ? 0 : rc);
            bool ro = raw.sqlite3_stmt_readonly(st) != 0;
            if (nc > 0)
            {
                var kinds = new char[nc];
                w.Write((byte)0x81);
                w.Write((short)nc);
                for (int i = 0; i < nc; i++)
                {
                    var d = (raw.sqlite3_column_decltype(st, i).utf8_to_string() ?? "").ToUpperInvariant();
                    var v = rows.Select(r => r[i]).FirstOrDefault(x => x != null);
                    kinds[i] = d == "" ? (v is long ? 'l' : v is double ? 'f' : v is byte[] ? 'x' : 's')
                        : d.Contains("BIGINT") ? 'l' : d.Contains("INT") ? 'i' : d.Contains("BIT") || d.Contains("BOOL") ? 'b'
                        : d.Contains("DATE") || d.Contains("TIME") ? 'd' : Regex.IsMatch(d, "REAL|FLOA|DOUB|DEC|NUM|MONEY") ? 'f'
                        : d.Contains("BLOB") || d.Contains("BINARY") ? 'x' : 's';
                    w.Write(0);
                    w.Write((short)1);
                    w.Write(kinds[i] switch
                    {
                        'i' => new byte[] { 0x26, 4 },
                        'l' => new byte[] { 0x26, 8 },
                        'b' => new byte[] { 0x68, 1 },
                        'f' => new byte[] { 0x6D, 8 },
                        'd' => new byte[] { 0x6F, 8 },
                        'x' => new byte[] { 0xA5, 255, 255 },
                        _ => new byte[] { 0xE7, 255, 255, 9, 4, 0xD0, 0, 0x34 }
                    });
                    B(w, raw.sqlite3_column_name(st, i).utf8_to_string());
                }
                foreach (var row in rows)
                {
                    w.Write((byte)0xD1);
                    for (int i = 0; i < nc; i++)
                        Write(w, kinds[i], row[i]);
                }
            }
            Done(w, done, 0x11, ro ? 0xC1 : 0xC3, ro ? rows.Count : raw.sqlite3_total_changes(h) - changes);
        }
    }
}

void Write(BinaryWriter w, char k, object v)
{
    if (v == null)
    {
        if (k is 's' or 'x')
            w.Write(-1L);
        else
            w.Write((byte)0);
        return;
    }
    switch (k)
    {
        case 'i': w.Write((byte)4); w.Write((int)Convert.ToInt64(v)); break;
        case 'l': w.Write((byte)8); w.Write(Convert.ToInt64(v)); break;
        case 'b': w.Write((byte)1); w.Write(Convert.ToInt64(v) != 0); break;
        case 'f': w.Write((byte)8); w.Write(Convert.ToDouble(v)); break;
        case 'd':
            var t = DateTime.Parse(Convert.ToString(v));
            w.Write((byte)8);
            w.Write((t.Date - new DateTime(1900, 1, 1)).Days);
            w.Write((int)Math.Round(t.TimeOfDay.TotalMilliseconds * .3));
            break;
        default:
            var b = v as byte[] ?? U.GetBytes(Convert.ToString(v));
            w.Write((long)b.Length);
            if (b.Length > 0)
            {
                w.Write(b.Length);
                w.Write(b);
            }
            w.Write(0);
            break;
    }
}

// An RPC parameter's TYPE_INFO and value, as long, double, string (datetime as text), byte[] or null.
object Value(BinaryReader r)
{
    int t = r.ReadByte();
    if (t is 0xE7 or 0xA7 or 0xEF or 0xAF or 0xA5 or 0xAD or 0x63 or 0x23 or 0x22)
    {
        bool text = t < 0x70, bin = t is 0xA5 or 0xAD or 0x22;
        int max = text ? r.ReadInt32() : r.ReadUInt16();
        if (!bin)
            r.ReadBytes(5);
        var m = new MemoryStream();
        if (max == 0xFFFF && !text)
        {
            if (r.ReadInt64() == -1)
                return null;
            for (int n; (n = r.ReadInt32()) > 0; )
                m.Write(r.ReadBytes(n));
        }
        else
        {
            int n = text ? r.ReadInt32() : r.ReadUInt16();
            if (n is -1 or 0xFFFF)
                return null;
            m.Write(r.ReadBytes(n));
        }
        return bin ? m.ToArray() : (t is 0xA7 or 0xAF or 0x23 ? Encoding.Latin1 : U).GetString(m.ToArray());
    }
    r.ReadByte();
    int scale = t is 0x6A or 0x6C ? r.ReadUInt16() >> 8 : 0, len = r.ReadByte();
    if (len == 0)
        return null;
    switch (t)
    {
        case 0x26: return len == 1 ? r.ReadByte() : len == 2 ? r.ReadInt16() : len == 4 ? r.ReadInt32() : r.ReadInt64();
        case 0x68: return (long)r.ReadByte();
        case 0x6D: return len == 4 ? r.ReadSingle() : r.ReadDouble();
        case 0x6F: return new DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / .3)).ToString("yyyy-MM-dd HH:mm:ss.fff");
        case 0x6A or 0x6C:
            bool neg = r.ReadByte() == 0;
            var a = new int[4];
            for (int i = 0; i < (len - 1) / 4; i++)
                a[i] = r.ReadInt32();
            return (double)new decimal(a[0], a[1], a[2], neg, (byte)scale);
    }
    throw new Exception($"Unsupported parameter type 0x{t:X2}");
}

// T-SQL to SQLite: [names], LEFT(x, n), INSERT ... OUTPUT inserted.COL (RETURNING), TOP n (LIMIT).
string Translate(string q)
{
    string ret = null;
    q = Regex.Replace(q, @"('(?:[^']|'')*')|\[([^\]]*)\]|\bLEFT\s*\(([^(),']+),|\bOUTPUT\s+((?:inserted\.\w+[\s,]*)+)", m =>
    {
        var g = m.Groups;
        if (g[2].Success)
            return $"\"{g[2]}\"";
        if (g[3].Success)
            return $"substr({g[3]}, 1,";
        if (g[4].Success)
            ret = Regex.Replace(g[4].Value, @"inserted\.", "", RegexOptions.IgnoreCase).Trim().TrimEnd(',');
        return g[4].Success ? " " : m.Value;
    }, RegexOptions.IgnoreCase);
    if (ret != null)
        q = q.TrimEnd().TrimEnd(';') + " RETURNING " + ret;
    for (Match m; (m = Regex.Matches(q, @"'(?:[^']|'')*'|\bTOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase).FirstOrDefault(x => x.Groups[1].Success)) != null; )
    {
        int i = m.Index + m.Length, depth = 0;
        for (bool lit = false; i < q.Length; i++)
            if (q[i] == '\'')
                lit = !lit;
            else if (!lit && ((q[i] == '(' ? ++depth : q[i] == ')' ? --depth : 0) < 0 || depth == 0 && q[i] == ';'))
                break;
        q = q[..m.Index] + q[(m.Index + m.Length)..i] + " LIMIT " + m.Groups[1] + " " + q[i..];
    }
    return q;
}

void Check(int rc)
{
    if (rc != 0)
        throw new Exception(raw.sqlite3_errmsg(db.Handle).utf8_to_string());
}

string S(BinaryReader r, int n) => U.GetString(r.ReadBytes(n * 2));

void B(BinaryWriter w, string v)
{
    v = v[..Math.Min(v.Length, 128)];
    w.Write((byte)v.Length);
    w.Write(U.GetBytes(v));
}

void Tok(BinaryWriter w, byte t, Action<BinaryWriter> f)
{
    var m = new MemoryStream();
    f(new BinaryWriter(m));
    w.Write(t);
    w.Write((short)m.Length);
    w.Write(m.ToArray());
}

void Done(BinaryWriter w, int t, int status, int cmd, long n)
{
    w.Write((byte)t);
    w.Write((short)status);
    w.Write((short)cmd);
    w.Write(n);
}
