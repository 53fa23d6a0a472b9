// Stands in for MongoDB: serves the wire protocol subset that MongoDB.Driver 2.30 uses (OP_QUERY handshake,
// OP_MSG commands) on 127.0.0.1:<port>, keeping databases and collections in memory.
using System.Net;
using System.Net.Sockets;
using System.Text;
using MongoDB.Bson;
using MongoDB.Bson.Serialization;

var l = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
l.Start();
Console.WriteLine($"MongoDB stand-in listening on 127.0.0.1:{args[0]}");
for (int n = 1; ; n++)
{
    var t = l.AcceptTcpClient();
    int id = n;
    new Thread(() => S.Serve(t, id)) { IsBackground = true }.Start();
}

class E(int c, string m) : Exception(m) { public int C = c; }

class Coll { public string N; public List<BsonDocument> D = new(), I = new(); }

static class S
{
    static readonly object L = new();
    static readonly Dictionary<string, Coll> Db = new();
    static readonly Dictionary<long, (Queue<BsonDocument> Q, string N)> Cs = new();
    static long Next;
    static int Rid;

    public static void Serve(TcpClient t, int cid)
    {
        using var s = t.GetStream();
        var h = new byte[16];
        try
        {
            while (true)
            {
                s.ReadExactly(h);
                int op = BitConverter.ToInt32(h, 12), p = 4;
                var b = new byte[BitConverter.ToInt32(h, 0) - 16];
                s.ReadExactly(b);
                uint f = BitConverter.ToUInt32(b, 0);
                BsonDocument c = null;
                if (op == 2004)
                {
                    while (b[p++] != 0) ;
                    var ns = Encoding.UTF8.GetString(b, 4, p - 5);
                    p += 8;
                    c = Doc(b, ref p);
                    if (c.GetElement(0).Name == "$query") c = c[0].AsBsonDocument;
                    c["$db"] = ns[..ns.IndexOf('.')];
                }
                else if (op == 2013)
                {
                    var q = new BsonDocument();
                    while (p < b.Length - (f & 1) * 4)
                        if (b[p++] == 0) c = Doc(b, ref p);
                        else
                        {
                            int e = p + BitConverter.ToInt32(b, p), k = p += 4;
                            while (b[p++] != 0) ;
                            var a = new BsonArray();
                            q[Encoding.UTF8.GetString(b, k, p - k - 1)] = a;
                            while (p < e) a.Add(Doc(b, ref p));
                        }
                    c.Merge(q);
                }
                else return;
                byte[] r;
                lock (L) r = Run(c, cid).ToBson();
                if (op == 2013 && (f & 2) != 0) continue;
                var pre = new byte[op == 2004 ? 20 : 5];
                if (op == 2004) pre[16] = 1;
                var m = new MemoryStream();
                var w = new BinaryWriter(m);
                w.Write(16 + pre.Length + r.Length);
                w.Write(Interlocked.Increment(ref Rid));
                w.Write(BitConverter.ToInt32(h, 4));
                w.Write(op == 2004 ? 1 : 2013);
                w.Write(pre);
                w.Write(r);
                s.Write(m.ToArray());
            }
        }
        catch (Exception) { }
        finally { t.Close(); }
    }

    static BsonDocument Doc(byte[] b, ref int p)
    {
        int n = BitConverter.ToInt32(b, p);
        var d = BsonSerializer.Deserialize<BsonDocument>(new MemoryStream(b, p, n));
        p += n;
        return d;
    }

    static BsonDocument Ok(BsonDocument d) => d.Add("ok", 1.0);

    static BsonDocument Run(BsonDocument c, int cid)
    {
        try
        {
            var cmd = c.GetElement(0);
            var ns = $"{c["$db"]}.{cmd.Value}";
            var k = Get(ns, false);
            switch (cmd.Name)
            {
                case "hello":
                case "isMaster":
                case "ismaster":
                    return Ok(new BsonDocument
                    {
                        { "helloOk", true }, { "ismaster", true }, { "isWritablePrimary", true },
                        { "maxBsonObjectSize", 16777216 }, { "maxMessageSizeBytes", 48000000 }, { "maxWriteBatchSize", 100000 },
                        { "localTime", DateTime.UtcNow }, { "connectionId", cid }, { "minWireVersion", 0 },
                        { "maxWireVersion", 13 }, { "readOnly", false }
                    });
                case "getLastError":
                    return Ok(new BsonDocument { { "connectionId", cid }, { "n", 0 }, { "err", BsonNull.Value } });
                case "ping":
                case "endSessions":
                    return Ok(new());
                case "find":
                    {
                        var f = c.GetValue("filter", new BsonDocument()).AsBsonDocument;
                        var r = (k?.D ?? new()).Where(d => M(d, f));
                        if (c.TryGetValue("sort", out var so))
                            r = r.OrderBy(d => d, Comparer<BsonDocument>.Create((x, y) =>
                                so.AsBsonDocument.Select(e => Cmp(G(x, e.Name), G(y, e.Name)) * e.Value.ToInt32()).FirstOrDefault(v => v != 0)));
                        r = r.Skip(c.GetValue("skip", 0).ToInt32());
                        int lim = c.GetValue("limit", 0).ToInt32();
                        if (lim != 0) r = r.Take(Math.Abs(lim));
                        bool one = lim < 0 || c.GetValue("singleBatch", false).ToBoolean();
                        return Cur(ns, new(r), one ? int.MaxValue : c.GetValue("batchSize", 101).ToInt32(), "firstBatch");
                    }
                case "getMore":
                    if (!Cs.TryGetValue(cmd.Value.ToInt64(), out var x))
                        throw new E(43, $"cursor id {cmd.Value} not found");
                    return Cur(x.N, x.Q, c.GetValue("batchSize", int.MaxValue).ToInt32(), "nextBatch", cmd.Value.ToInt64());
                case "killCursors":
                    foreach (var i in c["cursors"].AsBsonArray) Cs.Remove(i.ToInt64());
                    return Ok(new BsonDocument("cursorsKilled", c["cursors"]));
                case "insert":
                    k = Get(ns, true);
                    return Wr(c, "documents", (d, i) =>
                    {
                        if (!d.Contains("_id")) d.InsertAt(0, new("_id", ObjectId.GenerateNewId()));
                        Uniq(k, d, null);
                        k.D.Add(d);
                        return 1;
                    });
                case "update":
                    {
                        int m = 0;
                        var u = new BsonArray();
                        var r = Wr(c, "updates", (s, i) =>
                        {
                            var f = s["q"].AsBsonDocument;
                            var up = s["u"].AsBsonDocument;
                            var hit = Enumerable.Range(0, k?.D.Count ?? 0).Where(j => M(k.D[j], f))
                                .Take(s.GetValue("multi", false).ToBoolean() ? int.MaxValue : 1).ToList();
                            if (hit.Count == 0 && s.GetValue("upsert", false).ToBoolean())
                            {
                                var d = new BsonDocument();
                                Eqs(d, f);
                                d = Up(d, up, true);
                                var id = d.Contains("_id") ? d["_id"] : ObjectId.GenerateNewId();
                                d.Remove("_id");
                                d.InsertAt(0, new("_id", id));
                                k = Get(ns, true);
                                Uniq(k, d, null);
                                k.D.Add(d);
                                u.Add(new BsonDocument { { "index", i }, { "_id", id } });
                                return 1;
                            }
                            foreach (var j in hit)
                            {
                                var o = k.D[j];
                                var d = Up(o, up, false);
                                if (!d.ToBson().SequenceEqual(o.ToBson()))
                                {
                                    Uniq(k, d, o);
                                    k.D[j] = d;
                                    m++;
                                }
                            }
                            return hit.Count;
                        });
                        r["nModified"] = m;
                        if (u.Count > 0) r["upserted"] = u;
                        return r;
                    }
                case "delete":
                    return Wr(c, "deletes", (s, i) =>
                    {
                        int n = 0;
                        var f = s["q"].AsBsonDocument;
                        bool one = s.GetValue("limit", 0).ToInt32() == 1;
                        k?.D.RemoveAll(d => !(one && n > 0) && M(d, f) && ++n > 0);
                        return n;
                    });
                case "listIndexes":
                    return Cur(ns, new(Ix(k ?? throw new E(26, "ns does not exist: " + ns))), int.MaxValue, "firstBatch");
                case "createIndexes":
                    {
                        bool nw = k == null;
                        k = Get(ns, true);
                        int b = Ix(k).Count();
                        foreach (BsonDocument d in c["indexes"].AsBsonArray)
                            if (!Ix(k).Any(y => y["name"] == d["name"]))
                            {
                                d.InsertAt(0, new("v", 2));
                                k.I.Add(d);
                                try { foreach (var y in k.D) Uniq(k, y, y); }
                                catch { k.I.RemoveAt(k.I.Count - 1); throw; }
                            }
                        return Ok(new BsonDocument
                        {
                            { "createdCollectionAutomatically", nw }, { "numIndexesBefore", b }, { "numIndexesAfter", Ix(k).Count() }
                        });
                    }
                default:
                    throw new E(59, $"no such command: '{cmd.Name}'");
            }
        }
        catch (Exception e)
        {
            return new BsonDocument { { "ok", 0.0 }, { "errmsg", e.Message }, { "code", (e as E)?.C ?? 2 } };
        }
    }

    static Coll Get(string ns, bool c)
    {
        if (!Db.TryGetValue(ns, out var k) && c) Db[ns] = k = new Coll { N = ns };
        return k;
    }

    static IEnumerable<BsonDocument> Ix(Coll k) =>
        k.I.Prepend(new BsonDocument { { "v", 2 }, { "key", new BsonDocument("_id", 1) }, { "name", "_id_" } });

    static BsonDocument Cur(string ns, Queue<BsonDocument> q, int n, string f, long id = 0)
    {
        var a = new BsonArray();
        while (n-- > 0 && q.Count > 0) a.Add(q.Dequeue());
        if (q.Count > 0) Cs[id = id > 0 ? id : ++Next] = (q, ns);
        else
        {
            Cs.Remove(id);
            id = 0;
        }
        return Ok(new BsonDocument("cursor", new BsonDocument { { f, a }, { "id", id }, { "ns", ns } }));
    }

    static BsonDocument Wr(BsonDocument c, string f, Func<BsonDocument, int, int> a)
    {
        int n = 0, i = 0;
        var we = new BsonArray();
        foreach (var x in c[f].AsBsonArray)
        {
            try { n += a(x.AsBsonDocument, i); }
            catch (Exception e)
            {
                we.Add(new BsonDocument { { "index", i }, { "code", (e as E)?.C ?? 2 }, { "errmsg", e.Message } });
                if (c.GetValue("ordered", true).ToBoolean()) break;
            }
            i++;
        }
        var r = new BsonDocument("n", n);
        if (we.Count > 0) r["writeErrors"] = we;
        return Ok(r);
    }

    static bool Op(BsonValue v) => v is BsonDocument o && o.ElementCount > 0 && o.GetElement(0).Name[0] == '$';

    static bool M(BsonDocument d, BsonDocument f) => f.All(e => e.Name switch
    {
        "$and" => e.Value.AsBsonArray.All(x => M(d, x.AsBsonDocument)),
        "$or" => e.Value.AsBsonArray.Any(x => M(d, x.AsBsonDocument)),
        _ when e.Name[0] == '$' => throw new E(2, "unknown top level operator: " + e.Name),
        _ => Op(e.Value) ? e.Value.AsBsonDocument.All(o => o.Name switch
        {
            "$eq" => Eq(d, e.Name, o.Value),
            "$exists" => V(d, e.Name).Any() == o.Value.ToBoolean(),
            _ => throw new E(2, "unknown operator: " + o.Name)
        }) : Eq(d, e.Name, e.Value)
    });

    static bool Eq(BsonDocument d, string p, BsonValue x)
    {
        var v = V(d, p).ToList();
        return x.IsBsonNull ? v.Count == 0 || v.Any(y => y.IsBsonNull) : v.Any(y => Cmp(y, x) == 0);
    }

    static IEnumerable<BsonValue> V(BsonValue v, string p) => V(v, p.Split('.'), 0);

    static IEnumerable<BsonValue> V(BsonValue v, string[] p, int i)
    {
        if (i == p.Length)
        {
            yield return v;
            if (v is BsonArray a) foreach (var x in a) yield return x;
        }
        else if (v is BsonDocument d)
        {
            if (d.TryGetValue(p[i], out var c)) foreach (var x in V(c, p, i + 1)) yield return x;
        }
        else if (v is BsonArray a)
            foreach (var x in a)
                if (x is BsonDocument) foreach (var y in V(x, p, i)) yield return y;
    }

    static BsonValue G(BsonDocument d, string p) => V(d, p).FirstOrDefault() ?? BsonNull.Value;

    static int R(BsonValue v) => v.IsNumeric ? 3 : v.BsonType switch
    {
        BsonType.MinKey => 0,
        BsonType.Null or BsonType.Undefined => 1,
        BsonType.String => 4,
        BsonType.MaxKey => 99,
        var t => (int)t + 10
    };

    static int Cmp(BsonValue a, BsonValue b)
    {
        int r = R(a) - R(b);
        return r != 0 ? r : a.IsString ? string.CompareOrdinal(a.AsString, b.AsString) : a.CompareTo(b);
    }

    static void Eqs(BsonDocument d, BsonDocument f)
    {
        foreach (var e in f)
            if (e.Name == "$and") foreach (var x in e.Value.AsBsonArray) Eqs(d, x.AsBsonDocument);
            else if (e.Name[0] != '$')
                if (!Op(e.Value)) Set(d, e.Name, e.Value);
                else if (e.Value.AsBsonDocument.TryGetValue("$eq", out var v)) Set(d, e.Name, v);
    }

    static BsonDocument Up(BsonDocument o, BsonDocument u, bool ins)
    {
        var d = o.DeepClone().AsBsonDocument;
        if (!Op(u))
        {
            d = u.DeepClone().AsBsonDocument;
            if (o.Contains("_id") && !d.Contains("_id")) d.InsertAt(0, o.GetElement("_id"));
        }
        else
        {
            var l = u.Where(e => e.Name != "$setOnInsert" || ins).SelectMany(e => e.Value.AsBsonDocument.Select(f => (e.Name, f)))
                .OrderBy(x => x.f.Name, StringComparer.Ordinal).ToList();
            for (int i = 0; i < l.Count; i++)
            {
                var p = l[i].f.Name;
                if (l.Skip(i + 1).Any(x => x.f.Name == p || x.f.Name.StartsWith(p + ".")))
                    throw new E(40, $"Updating the path '{p}' would create a conflict at '{p}'");
                if (l[i].Name == "$unset") Unset(d, p);
                else if (l[i].Name is "$set" or "$setOnInsert") Set(d, p, l[i].f.Value);
                else throw new E(9, "Unknown modifier: " + l[i].Name);
            }
        }
        if (o.Contains("_id") && !(d.Contains("_id") && Cmp(o["_id"], d["_id"]) == 0))
            throw new E(66, "Performing an update on the path '_id' would modify the immutable field '_id'");
        return d;
    }

    static void Set(BsonDocument d, string p, BsonValue v)
    {
        var k = p.Split('.');
        foreach (var n in k[..^1])
        {
            if (!d.TryGetValue(n, out var x)) d[n] = x = new BsonDocument();
            d = x as BsonDocument ?? throw new E(28, $"Cannot create field '{p}' in element {{{n}: {x}}}");
        }
        d[k[^1]] = v;
    }

    static void Unset(BsonDocument d, string p)
    {
        var k = p.Split('.');
        foreach (var n in k[..^1])
            if ((d = d.GetValue(n, null) as BsonDocument) == null) return;
        d.Remove(k[^1]);
    }

    static bool In(BsonDocument x, BsonDocument d) =>
        !x.TryGetValue("partialFilterExpression", out var f) || M(d, f.AsBsonDocument);

    static void Uniq(Coll k, BsonDocument d, BsonDocument o)
    {
        foreach (var x in Ix(k).Where(x => x["name"] == "_id_" || x.GetValue("unique", false).ToBoolean()))
            if (In(x, d) && k.D.Any(y => !ReferenceEquals(y, o) && In(x, y) && x["key"].AsBsonDocument.Names.All(n => Cmp(G(y, n), G(d, n)) == 0)))
                throw new E(11000, $"E11000 duplicate key error collection: {k.N} index: {x["name"]}");
    }
}
