// Plain stand-in for SQL Server (not the real thing): the T-SQL interpreter over SQLite stores,
// one store per catalog, schema files, stored procedures from plain .sql files.
using System.Collections.Concurrent;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

class SqlErr : Exception
{
    public int Num, Cls;
    public SqlErr(int num, string msg, int cls = 16) : base(msg) { Num = num; Cls = cls; }
}

interface ISink
{
    void Rows(List<Col> cols, List<object[]> rows);
    void Done(long count, bool select, bool hasCount);
    void Env(byte type, byte[] nv, byte[] ov);
    void EnvStr(byte type, string nv, string ov);
}

class Col { public string Name; public TI Ti; }
class Var { public string Type; public object Val; public string Table; }
class Ctx { public Dictionary<string, Var> V = new(StringComparer.OrdinalIgnoreCase); public bool Returned, Brk, Cont; public object Ret; public string Proc = ""; }
class Arg { public string Name; public object Val; public TI Ti; public bool Out; public string TvpType; public List<object[]> TvpRows; }

static class Store
{
    public static string DataDir, Root;
    public static List<string> ExtraProcDirs = new();
    static readonly object Lk = new();
    public static string San(string s) => Regex.Replace(s.ToLowerInvariant(), @"[^\w\-]", "_");
    public static string FileOf(string cat, string schema = null) => Path.Combine(DataDir, San(cat) + (schema == null ? "" : "." + San(schema)) + ".db");

    public static void Open(string cat, Sess s)
    {
        lock (Lk)
        {
            Directory.CreateDirectory(DataDir);
            var f = FileOf(cat); bool isNew = !File.Exists(f);
            s.Db = Connect(f, s); s.Schemas.Clear(); s.DbName = cat;
            s.RefreshSchemas();
            if (!isNew) return;
            var sink = s.Out; s.Out = null;
            try
            {
                var schema = SchemaFile(cat);
                if (schema != null)
                    foreach (var chunk in Regex.Split(File.ReadAllText(schema), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                        s.RunBatch(chunk, new Ctx());
            }
            catch
            {
                s.Db.Dispose(); s.Db = null; SqliteConnection.ClearAllPools();
                foreach (var x in Directory.GetFiles(DataDir, San(cat) + ".*")) File.Delete(x);
                throw;
            }
            finally { s.Out = sink; }
        }
    }

    static string Find(string dir, string name)
    {
        if (!Directory.Exists(dir)) return null;
        return Directory.GetFiles(dir, "*.sql").FirstOrDefault(p => Path.GetFileNameWithoutExtension(p).Equals(name, StringComparison.OrdinalIgnoreCase));
    }
    static string SchemaFile(string cat) =>
        Find(Path.Combine(Root, "Test4", "App_Data"), cat)
        ?? Find(Path.Combine(Root, "stubs", "sqlserver", "catalogs"), cat)
        ?? Find(Path.Combine(Root, "stubs", "sqlserver", "catalogs"), "_accounting");

    public static SqliteConnection Connect(string file, Sess s)
    {
        var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = file, Pooling = false, DefaultTimeout = 30 }.ToString());
        c.Open();
        Fn.Register(c, s);
        using (var cmd = c.CreateCommand()) { cmd.CommandText = "PRAGMA journal_mode=WAL; PRAGMA busy_timeout=30000;"; cmd.ExecuteNonQuery(); }
        return c;
    }
}

static class Procs
{
    public class P { public string Name, Type; public List<Tok> Default; public bool Out, IsTable; }
    public class Def { public List<P> Ps = new(); public Blk Body; }

    static IEnumerable<string> Dirs(string cat)
    {
        foreach (var b in new[] { Path.Combine(Store.Root, "Test4", "App_Data", "procedures"), Path.Combine(Store.Root, "stubs", "sqlserver", "procedures") })
        { yield return Path.Combine(b, cat); yield return b; }
        foreach (var d in Store.ExtraProcDirs) yield return d;
    }

    public static Dictionary<string, string> Index(string cat)
    {
        var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var dir in Dirs(cat ?? ""))
        {
            if (!Directory.Exists(dir)) continue;
            var files = Directory.GetFiles(dir, "*.sql").OrderBy(x => x, StringComparer.Ordinal).ToList();
            foreach (var f in files) d.TryAdd(Path.GetFileNameWithoutExtension(f), f);
            foreach (var f in files)
            {
                foreach (var line in File.ReadLines(f).Take(5))
                {
                    var m = Regex.Match(line, @"^\s*--\s*names\s*:(.*)$", RegexOptions.IgnoreCase);
                    if (m.Success) foreach (var n in m.Groups[1].Value.Split(',')) if (n.Trim().Length > 0) d.TryAdd(n.Trim(), f);
                }
            }
        }
        return d;
    }

    public static Def Parse(string text)
    {
        var t = Lex.Run(Regex.Replace(text, @"^\s*GO\s*$", "", RegexOptions.Multiline | RegexOptions.IgnoreCase));
        int i = t.FindIndex(x => x.Is("PROC") || x.Is("PROCEDURE"));
        if (i < 0) throw new SqlErr(102, "Procedure file has no CREATE PROCEDURE");
        i++;
        while (i < t.Count && t[i].K != K.Var && !t[i].Is("AS") && !t[i].Is("(")) i++;
        var def = new Def(); List<Tok> plist; int k;
        if (i < t.Count && t[i].Is("(")) { int e = Tx.Match(t, i); plist = Tx.Sl(t, i + 1, e); k = Tx.Find(t, e + 1, t.Count, "AS"); }
        else { k = i; int d = 0; for (; k < t.Count; k++) { if (t[k].Is("(")) d++; else if (t[k].Is(")")) d--; else if (d == 0 && t[k].Is("AS") && t[k - 1].K != K.Var) break; } plist = Tx.Sl(t, i, k); }
        foreach (var p in Tx.SplitCommas(plist))
        {
            if (p.Count == 0 || p[0].K != K.Var) continue;
            var q = new P { Name = p[0].V }; int j = 1; if (j < p.Count && p[j].Is("AS")) j++;
            int eq = Tx.Find(p, j, p.Count, "="), fl = Tx.Find(p, j, p.Count, "OUTPUT", "OUT", "READONLY");
            int typeEnd = eq >= 0 ? eq : fl >= 0 ? fl : p.Count;
            q.Type = Tx.TypeText(Tx.Sl(p, j, typeEnd));
            if (eq >= 0) q.Default = Tx.Sl(p, eq + 1, fl > eq ? fl : p.Count);
            q.Out = p.Any(x => x.Is("OUTPUT") || x.Is("OUT")); q.IsTable = p.Any(x => x.Is("READONLY"));
            def.Ps.Add(q);
        }
        def.Body = new Parser(Tx.Sl(t, k + 1, t.Count)).All();
        return def;
    }
}

class Sess
{
    public SqliteConnection Db; public string DbName; public ISink Out;
    public HashSet<string> Schemas = new(StringComparer.OrdinalIgnoreCase);
    public int TranCount; public long TxId; public object ScopeId = DBNull.Value; public long RowCount; public bool NoCount;
    public string ErrMsg = ""; public int ErrNum;
    Ctx cur;
    static long txSeq;

    public void Use(string cat)
    {
        // Changing database rolls back any open transaction in this stub, unlike SQL Server, where
        // USE inside a transaction leaves the transaction open.
        if (TranCount > 0) TranRollback();
        Db?.Dispose(); Db = null;
        Store.Open(cat, this);
    }

    public string VarType(string name) => cur != null && cur.V.TryGetValue(name, out var v) ? v.Type : null;

    public bool RefreshSchemas()
    {
        bool added = false;
        foreach (var f in Directory.GetFiles(Store.DataDir, Store.San(DbName) + ".*.db"))
        {
            var n = Path.GetFileNameWithoutExtension(f).Substring(Store.San(DbName).Length + 1);
            if (Schemas.Contains(n)) continue;
            Raw($"ATTACH DATABASE '{f.Replace("'", "''")}' AS \"{n}\"; PRAGMA \"{n}\".journal_mode=WAL;");
            Schemas.Add(n); added = true;
        }
        return added;
    }

    void EnsureSchema(string schema)
    {
        if (schema == null || schema.Equals("dbo", StringComparison.OrdinalIgnoreCase) || Schemas.Contains(schema)) return;
        var f = Store.FileOf(DbName, schema);
        Raw($"ATTACH DATABASE '{f.Replace("'", "''")}' AS \"{schema}\"; PRAGMA \"{schema}\".journal_mode=WAL;");
        Schemas.Add(schema);
    }

    public void Raw(string sql, Dictionary<string, object> ps = null)
    {
        using var c = Db.CreateCommand(); c.CommandText = sql;
        if (ps != null) foreach (var kv in ps) c.Parameters.AddWithValue(kv.Key, kv.Value ?? DBNull.Value);
        c.ExecuteNonQuery();
    }
    object RawScalar(string sql, Dictionary<string, object> ps = null)
    {
        using var c = Db.CreateCommand(); c.CommandText = sql;
        if (ps != null) foreach (var kv in ps) c.Parameters.AddWithValue(kv.Key, kv.Value ?? DBNull.Value);
        var r = c.ExecuteScalar(); return r is DBNull ? null : r;
    }

    // ---- catalog look-ups ----
    (string db, string table) Resolve(string name)
    {
        var parts = Lex.Run(name).Where(x => x.IsName).Select(x => x.V).ToList();
        if (parts.Count == 0) return ("main", name);
        var schema = parts.Count > 1 ? parts[^2] : "dbo";
        if (schema.Equals("dbo", StringComparison.OrdinalIgnoreCase)) return ("main", parts[^1]);
        if (!Schemas.Contains(schema)) RefreshSchemas();
        return (Schemas.Contains(schema) ? schema : null, parts[^1]);
    }
    public object ObjectId(string name, string type = null)
    {
        // Every procedure found in the file index gives the same object id, 1, in this stub,
        // unlike SQL Server's OBJECT_ID, which returns each procedure's own distinct id.
        if (type != null && type.Trim().Equals("P", StringComparison.OrdinalIgnoreCase))
            return Procs.Index(DbName).ContainsKey(ProcKey(name)) ? 1 : null;
        var (db, t) = Resolve(name); if (db == null) return null;
        var r = RawScalar($"SELECT rowid FROM \"{db}\".sqlite_master WHERE type IN ('table','view') AND name = @n COLLATE NOCASE", new() { ["@n"] = t });
        return r == null ? null : Convert.ToInt64(r) + 1000;
    }
    public object ColLength(string table, string col)
    {
        var (db, t) = Resolve(table); if (db == null) return null;
        var r = RawScalar("SELECT type FROM pragma_table_info(@t, @d) WHERE name = @c COLLATE NOCASE", new() { ["@t"] = t, ["@d"] = db, ["@c"] = col });
        if (r == null) return null;
        var m = Regex.Match(r.ToString(), @"_(\d+)"); return m.Success ? long.Parse(m.Groups[1].Value) : 8L;
    }
    public void FillSysProcedures()
    {
        Raw("CREATE TEMP TABLE IF NOT EXISTS sys_procedures(name TEXT COLLATE tsql, schema_id INTEGER, object_id INTEGER); DELETE FROM temp.sys_procedures;");
        int i = 1;
        foreach (var n in Procs.Index(DbName).Keys) Raw("INSERT INTO temp.sys_procedures VALUES(@n, 1, @i)", new() { ["@n"] = n, ["@i"] = (long)i++ });
    }

    // ---- transactions ----
    static byte[] Desc(long id) => BitConverter.GetBytes(id);
    public void TranBegin()
    {
        if (TranCount++ > 0) return;
        Raw("BEGIN IMMEDIATE"); TxId = Interlocked.Increment(ref txSeq);
        Out?.Env(8, Desc(TxId), Array.Empty<byte>());
    }
    public void TranCommit()
    {
        if (TranCount == 0) throw new SqlErr(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (--TranCount > 0) return;
        Raw("COMMIT"); Out?.Env(9, Array.Empty<byte>(), Desc(TxId));
    }
    public void TranRollback()
    {
        if (TranCount == 0) throw new SqlErr(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        TranCount = 0;
        try { Raw("ROLLBACK"); } catch (SqliteException) { }
        Out?.Env(10, Array.Empty<byte>(), Desc(TxId));
    }
    public string LoginDb;
    public void Reset()
    {
        if (LoginDb != null && DbName != LoginDb) Use(LoginDb);
        if (TranCount > 0) { TranCount = 0; try { Raw("ROLLBACK"); } catch (SqliteException) { } }
        NoCount = false;
        if (Db == null) return;
        var temps = new List<string>();
        using (var c = Db.CreateCommand()) { c.CommandText = "SELECT name FROM temp.sqlite_master WHERE type = 'table'"; using var r = c.ExecuteReader(); while (r.Read()) temps.Add(r.GetString(0)); }
        foreach (var n in temps) Raw($"DROP TABLE temp.\"{n.Replace("\"", "\"\"")}\"");
    }

    // ---- interpreter ----
    public void RunBatch(string text, Ctx c)
    {
        var t = Lex.Run(text);
        int i = t.FindIndex(x => !x.Is(";"));
        if (i >= 0 && i + 1 < t.Count && (t[i].Is("CREATE") || t[i].Is("ALTER")) && (t[i + 1].Is("PROC") || t[i + 1].Is("PROCEDURE"))) return; // procedures live in files
        Exec(new Parser(t).All(), c);
    }

    public void Exec(Stmt s, Ctx c)
    {
        switch (s)
        {
            case Blk b: foreach (var x in b.L) { if (c.Returned || c.Brk || c.Cont) break; Exec(x, c); } break;
            case IfS i: if (Bool(i.Cond, c)) Exec(i.Then, c); else if (i.Else != null) Exec(i.Else, c); break;
            // A WHILE loop that passes about a million iterations throws error 50000 in this stub,
            // unlike SQL Server, which sets no iteration limit on WHILE.
            case WhileS w: for (int n = 0; !c.Returned && Bool(w.Cond, c); n++) { if (n > 1000000) throw new SqlErr(50000, "WHILE loop ran too long"); Exec(w.Body, c); c.Cont = false; if (c.Brk) { c.Brk = false; break; } } break;
            case TryS t:
                try { Exec(t.Try, c); }
                catch (SqlErr e) { ErrMsg = e.Message; ErrNum = e.Num; Exec(t.Catch, c); }
                break;
            case Sq q:
                try { Simple(q.T, c); }
                catch (SqliteException e) { Console.Error.WriteLine($"[sql error] {e.Message}\n  {Lex.Emit(q.T)}"); throw Map(e); }
                break;
        }
    }

    bool Bool(List<Tok> cond, Ctx c)
    {
        var e = new List<Tok> { new(K.Id, "CASE"), new(K.Id, "WHEN") }; e.AddRange(cond);
        e.AddRange(new[] { new Tok(K.Id, "THEN"), new Tok(K.Num, "1"), new Tok(K.Id, "ELSE"), new Tok(K.Num, "0"), new Tok(K.Id, "END") });
        return Convert.ToInt64(Scalar(e, c) ?? 0L) != 0;
    }

    public object Scalar(List<Tok> expr, Ctx c)
    {
        var t = new List<Tok> { new(K.Id, "SELECT") }; t.AddRange(expr);
        var rows = Run(t, c, true);
        return rows.Count == 0 || rows[0][0] is DBNull ? null : rows[0][0];
    }

    void Simple(List<Tok> t, Ctx c)
    {
        if (t.Count == 0) return;
        cur = c;
        var k = t[0].V.ToUpperInvariant();
        if (t[0].K != K.Id) k = "";
        switch (k)
        {
            case "DECLARE": Declare(Tx.Sl(t, 1, t.Count), c); return;
            case "SET":
                if (t.Count > 2 && t[1].K == K.Var)
                {
                    var v = Lookup(c, t[1].V); var e = Tx.Sl(t, 3, t.Count);
                    if (t[2].V is "+=" or "-=") e = new List<Tok> { t[1], new(K.Op, t[2].V[..1]), new(K.Sym, "(") }.Concat(e).Append(new Tok(K.Sym, ")")).ToList();
                    v.Val = Conv.To(v.Type, Scalar(e, c)); RowCount = 1; return;
                }
                // Only NOCOUNT is acted on here. Every other SET option, such as XACT_ABORT or
                // ANSI_NULLS, is skipped without effect, unlike SQL Server, which applies each
                // option to the session.
                if (t.Count > 2 && t[1].Is("NOCOUNT")) NoCount = t[2].Is("ON");
                return;
            case "SELECT":
                int a = 1; if (a < t.Count && t[a].Is("TOP")) a += t[a + 1].Is("(") ? Tx.Match(t, a + 1) - a + 1 : 2;
                if (a + 1 < t.Count && t[a].K == K.Var && t[a + 1].Is("=")) { SelectAssign(t, a, c); return; }
                if (Tx.Find(t, 1, t.Count, "INTO") is int into && into > 0)
                {
                    var (_, nm) = TableName(t, into + 1, out int after);
                    var q = Tx.Rewrite(Tx.Sl(t, 0, into).Concat(Tx.Sl(t, after, t.Count)).ToList(), this);
                    Run(new List<Tok> { new(K.Id, "CREATE"), new(K.Id, nm[^1].V.StartsWith('#') ? "TEMP" : ""), new(K.Id, "TABLE") }.Concat(nm).Append(new Tok(K.Id, "AS")).Concat(q).ToList(), c, false, true);
                    RowCount = Convert.ToInt64(RawScalar($"SELECT COUNT(*) FROM {Lex.Emit(nm)}") ?? 0L);
                    if (!NoCount) Out?.Done(RowCount, false, true);
                    return;
                }
                break;
            case "BEGIN": TranBegin(); return;
            case "COMMIT": TranCommit(); return;
            case "ROLLBACK": TranRollback(); return;
            // SAVE TRANSACTION makes no savepoint in this stub, so a later ROLLBACK to that name
            // still goes through TranRollback and rolls back everything. PRINT sends nothing to
            // the client. SQL Server creates the savepoint and returns the PRINT text as an
            // informational message.
            case "SAVE": case "PRINT": return;
            case "BREAK": c.Brk = true; return;
            case "CONTINUE": c.Cont = true; return;
            case "RETURN": c.Ret = t.Count > 1 ? Scalar(Tx.Sl(t, 1, t.Count), c) : 0L; c.Returned = true; return;
            case "USE": { var old = DbName; Use(t[1].V); Out?.EnvStr(1, DbName, old); return; }
            // RAISERROR always throws error 50000 here with the message text unformatted.
            // Substitution arguments and state are ignored, and even severity 10 or lower throws
            // and enters CATCH. SQL Server fills in the printf-style arguments, and at severity 10
            // or lower it only sends an informational message.
            case "RAISERROR":
                { var args = Tx.SplitCommas(Tx.Sl(t, 2, Tx.Match(t, 1))); throw new SqlErr(50000, Conv.Str(Scalar(args[0], c)), args.Count > 1 ? (int)Convert.ToInt64(Scalar(args[1], c)) : 16); }
            case "THROW":
                { var args = Tx.SplitCommas(Tx.Sl(t, 1, t.Count)); if (args.Count < 2) throw new SqlErr(ErrNum, ErrMsg); throw new SqlErr((int)Convert.ToInt64(Scalar(args[0], c)), Conv.Str(Scalar(args[1], c))); }
            case "EXEC": case "EXECUTE": ExecProc(t, c); return;
            // TRUNCATE becomes a plain DELETE here, so an AUTOINCREMENT identity keeps counting
            // from its last value. SQL Server's TRUNCATE TABLE resets the identity to its seed.
            case "TRUNCATE": Run(new List<Tok> { new(K.Id, "DELETE"), new(K.Id, "FROM") }.Concat(Tx.Sl(t, 2, t.Count)).ToList(), c, false); return;
            case "CREATE":
                if (t[1].Is("TABLE")) { CreateTable(t, c); return; }
                if (t[1].Is("TYPE")) { CreateType(t); return; }
                if (t[1].Is("SCHEMA")) { EnsureSchema(t[2].V); return; }
                if (t[1].Is("PROC") || t[1].Is("PROCEDURE")) return;
                if (Tx.Find(t, 1, t.Count, "INDEX") is int ix && ix > 0 && ix < 5) { CreateIndex(t, ix, c); return; }
                break;
            case "ALTER":
                if (t[1].Is("TABLE") && Tx.Find(t, 2, t.Count, "ADD") is int ad && ad > 0) { AlterAdd(t, ad, c); return; }
                // ALTER TABLE … ALTER COLUMN is accepted and does nothing in this stub, unlike SQL
                // Server, which changes the column's type or nullability.
                if (t[1].Is("TABLE") && Tx.Find(t, 2, t.Count, "ALTER") > 0) return;
                break;
        }
        Run(t, c, false);
    }

    Var Lookup(Ctx c, string name) => c.V.TryGetValue(name, out var v) ? v : throw new SqlErr(137, $"Must declare the scalar variable \"{name}\".");

    void Declare(List<Tok> t, Ctx c)
    {
        foreach (var p in Tx.SplitCommas(t))
        {
            int j = 1; if (p[j].Is("AS")) j++;
            if (p[j].Is("TABLE"))
            {
                var tn = "tv_" + Store.San(p[0].V.TrimStart('@')) + "_" + c.GetHashCode();
                MakeTemp(tn, Tx.Sl(p, j + 2, Tx.Match(p, j + 1)), c);
                c.V[p[0].V] = new Var { Type = "table", Table = tn }; continue;
            }
            int eq = Tx.Find(p, j, p.Count, "=");
            var type = Tx.TypeText(Tx.Sl(p, j, eq < 0 ? p.Count : eq));
            var v = new Var { Type = type, Val = DBNull.Value }; 
            if (eq >= 0) v.Val = Conv.To(type, Scalar(Tx.Sl(p, eq + 1, p.Count), c));
            c.V[p[0].V] = v;
        }
    }

    void SelectAssign(List<Tok> t, int a, Ctx c)
    {
        int end = Tx.Find(t, a, t.Count, "FROM", "WHERE", "GROUP", "ORDER", "UNION"); if (end < 0) end = t.Count;
        var items = Tx.SplitCommas(Tx.Sl(t, a, end));
        var q = Tx.Sl(t, 0, a);
        for (int i = 0; i < items.Count; i++) { if (i > 0) q.Add(new Tok(K.Sym, ",")); q.AddRange(Tx.Sl(items[i], 2, items[i].Count)); }
        q.AddRange(Tx.Sl(t, end, t.Count));
        var rows = Run(q, c, true);
        if (rows.Count == 0) return;
        var last = rows[^1];
        for (int i = 0; i < items.Count; i++) { var v = Lookup(c, items[i][0].V); v.Val = Conv.To(v.Type, last[i] is DBNull ? null : last[i]); }
    }

    // EXEC [@r =] name [@p =] value [OUTPUT], ...
    void ExecProc(List<Tok> t, Ctx c)
    {
        int i = 1; Var ret = null;
        if (t[1].Is("(")) { RunBatch(Conv.Str(Scalar(Tx.Sl(t, 2, Tx.Match(t, 1)), c)) ?? "", c); return; }
        if (t[i].K == K.Var && t[i + 1].Is("=")) { ret = Lookup(c, t[i].V); i += 2; }
        var sb = new StringBuilder(); while (i < t.Count && (t[i].IsName || t[i].Is(".") || t[i].Is("-"))) sb.Append(t[i++].V);
        var args = new List<Arg>(); var outs = new List<(Arg, Var)>();
        foreach (var p in Tx.SplitCommas(Tx.Sl(t, i, t.Count)))
        {
            var a = new Arg(); var e = p;
            if (e.Count > 1 && e[0].K == K.Var && e[1].Is("=")) { a.Name = e[0].V; e = Tx.Sl(e, 2, e.Count); }
            if (e.Count > 0 && (e[^1].Is("OUTPUT") || e[^1].Is("OUT"))) { a.Out = true; e = Tx.Sl(e, 0, e.Count - 1); if (e.Count == 1 && e[0].K == K.Var) outs.Add((a, Lookup(c, e[0].V))); }
            if (e.Count == 1 && e[0].K == K.Var && Lookup(c, e[0].V).Table != null) { a.TvpType = "@" + Lookup(c, e[0].V).Table; }
            else a.Val = e.Count == 1 && e[0].IsName && !e[0].Is("NULL") ? e[0].V : Scalar(e, c);
            args.Add(a);
        }
        object st = 0L;
        if (sb.ToString().Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            var dc = new Ctx { Proc = c.Proc };
            var decl = Tx.SplitCommas(Lex.Run(args.Count > 1 ? Conv.Str(args[1].Val) ?? "" : ""));
            foreach (var a in args.Skip(2)) dc.V[a.Name] = new Var { Type = decl.FirstOrDefault(d => d.Count > 1 && d[0].V.Equals(a.Name, StringComparison.OrdinalIgnoreCase)) is { } d ? Tx.TypeText(d.Skip(1).TakeWhile(x => !x.Is("OUTPUT") && !x.Is("OUT")).ToList()) : null, Val = a.Val };
            RunBatch(Conv.Str(args[0].Val) ?? "", dc);
            foreach (var a in args.Skip(2)) if (a.Out) a.Val = dc.V[a.Name].Val;
        }
        else st = CallProc(sb.ToString(), args);
        if (ret != null) ret.Val = st;
        foreach (var (a, v) in outs) v.Val = Conv.To(v.Type, a.Val);
        cur = c;
    }

    static string ProcKey(string name) { var k = name.Replace("[", "").Replace("]", "").Trim(); return k[(k.LastIndexOf('.') + 1)..]; }

    public object CallProc(string name, List<Arg> args)
    {
        var key = ProcKey(name);
        if (!Procs.Index(DbName).TryGetValue(key, out var file)) throw new SqlErr(2812, $"Could not find stored procedure '{name}'.");
        var def = Procs.Parse(File.ReadAllText(file));
        var c = new Ctx { Proc = key }; var temps = new List<string>();
        var given = new Dictionary<string, Arg>(StringComparer.OrdinalIgnoreCase);
        for (int i = 0; i < args.Count; i++)
        {
            var a = args[i];
            var nm = string.IsNullOrEmpty(a.Name) ? (i < def.Ps.Count ? def.Ps[i].Name : null) : a.Name;
            if (nm == null || !def.Ps.Any(p => p.Name.Equals(nm, StringComparison.OrdinalIgnoreCase)))
                throw new SqlErr(8145, $"{a.Name ?? "@" + i} is not a parameter for procedure {key}.");
            given[nm] = a;
        }
        cur = c;
        foreach (var p in def.Ps)
        {
            if (given.TryGetValue(p.Name, out var a))
            {
                if (p.IsTable)
                {
                    if (a.TvpType != null && a.TvpType.StartsWith("@")) { c.V[p.Name] = new Var { Type = "table", Table = a.TvpType[1..] }; continue; }
                    var tn = "tv_" + Store.San(p.Name.TrimStart('@')) + "_" + c.GetHashCode(); temps.Add(tn);
                    FillTvp(tn, p.Type, a.TvpRows ?? new());
                    c.V[p.Name] = new Var { Type = "table", Table = tn };
                }
                else c.V[p.Name] = new Var { Type = p.Type, Val = Conv.To(p.Type, a.Val) };
            }
            else if (p.Default != null) c.V[p.Name] = new Var { Type = p.Type, Val = Conv.To(p.Type, Scalar(p.Default, c)) };
            else throw new SqlErr(201, $"Procedure or function '{key}' expects parameter '{p.Name}', which was not supplied.");
        }
        bool nc = NoCount; var scope = ScopeId; ScopeId = DBNull.Value;
        try { Exec(def.Body, c); }
        finally { NoCount = nc; ScopeId = scope; foreach (var tn in temps) try { Raw($"DROP TABLE IF EXISTS temp.\"{tn}\""); } catch (SqliteException) { } }
        foreach (var kv in given) if (kv.Value.Out && c.V.TryGetValue(kv.Key, out var v)) kv.Value.Val = v.Val;
        return c.Ret ?? 0L;
    }

    void FillTvp(string tn, string typeName, List<object[]> rows)
    {
        var tname = typeName.Contains('.') ? typeName[(typeName.LastIndexOf('.') + 1)..] : typeName;
        var defs = RawScalar("SELECT defs FROM __tsql_types WHERE name = @n COLLATE NOCASE", new() { ["@n"] = tname.Trim('[', ']') }) as string;
        int n = rows.Count > 0 ? rows[0].Length : 0;
        if (defs == null) defs = n == 0 ? "c1" : string.Join(",", Enumerable.Range(1, n).Select(i => "c" + i));
        Raw($"DROP TABLE IF EXISTS temp.\"{tn}\"; CREATE TEMP TABLE \"{tn}\" ({defs})");
        foreach (var r in rows)
        {
            var ps = new Dictionary<string, object>(); for (int i = 0; i < r.Length; i++) ps["@p" + i] = Conv.Norm(r[i]);
            Raw($"INSERT INTO temp.\"{tn}\" VALUES ({string.Join(",", Enumerable.Range(0, r.Length).Select(i => "@p" + i))})", ps);
        }
    }

    // ---- DDL ----
    (string schema, List<Tok> name) TableName(List<Tok> t, int i, out int next)
    {
        var parts = new List<Tok> { t[i] }; next = i + 1;
        while (next + 1 < t.Count && t[next].Is(".")) { parts.Add(t[next + 1]); next += 2; }
        string schema = parts.Count > 1 ? parts[^2].V : null;
        if (schema != null && schema.Equals("dbo", StringComparison.OrdinalIgnoreCase)) schema = null;
        var n = new List<Tok>();
        if (schema != null) { EnsureSchema(schema); n.Add(new Tok(K.QId, schema)); n.Add(new Tok(K.Sym, ".")); }
        n.Add(new Tok(K.QId, parts[^1].V));
        return (schema, n);
    }

    string ColumnDefs(List<Tok> defs, Ctx c, bool allowIdentity)
    {
        var items = Tx.SplitCommas(defs);
        var idCol = allowIdentity ? items.FirstOrDefault(d => d.Any(x => x.Is("IDENTITY")))?[0].V : null;
        var o = new List<string>();
        foreach (var d in items)
        {
            if (d.Count == 0) continue;
            var lead = d[0];
            if (lead.K == K.Id && (lead.Is("CONSTRAINT") || lead.Is("PRIMARY") || lead.Is("UNIQUE") || lead.Is("FOREIGN") || lead.Is("CHECK") || lead.Is("INDEX")))
            {
                var x = Strip(d);
                int pk = x.FindIndex(y => y.Is("PRIMARY"));
                if (pk >= 0 && idCol != null)
                {
                    var cols = x.Skip(pk).Where(y => y.IsName && !y.Is("PRIMARY") && !y.Is("KEY") && !y.Is("ASC") && !y.Is("DESC")).ToList();
                    if (cols.Count == 1 && cols[0].V.Equals(idCol, StringComparison.OrdinalIgnoreCase)) continue;
                    x[pk] = new Tok(K.Id, "UNIQUE"); x.RemoveAt(pk + 1);
                }
                if (lead.Is("INDEX")) continue;
                o.Add(Lex.Emit(x)); continue;
            }
            o.Add(ColumnDef(d, c, idCol));
        }
        return string.Join(", ", o);
    }

    static readonly string[] ColWords = { "NOT", "NULL", "DEFAULT", "CONSTRAINT", "PRIMARY", "UNIQUE", "IDENTITY", "CHECK", "REFERENCES", "COLLATE", "CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL", "FOREIGN" };
    string ColumnDef(List<Tok> d, Ctx c, string idCol)
    {
        int j = 1; while (j < d.Count && !ColWords.Any(w => d[j].Is(w))) j++;
        var type = Tx.TypeText(Tx.Sl(d, 1, j));
        bool ident = idCol != null && d[0].V.Equals(idCol, StringComparison.OrdinalIgnoreCase);
        var sb = new StringBuilder(new Tok(K.QId, d[0].V).ToString()).Append(' ');
        sb.Append(ident ? "integer PRIMARY KEY AUTOINCREMENT" : Tx.DeclType(type));
        if (!ident && Tx.IsTextType(type)) sb.Append(" COLLATE tsql");
        var rest = Strip(Tx.Sl(d, j, d.Count));
        for (int i = 0; i < rest.Count; i++)
        {
            var x = rest[i];
            if (x.Is("IDENTITY")) { if (i + 1 < rest.Count && rest[i + 1].Is("(")) i = Tx.Match(rest, i + 1); continue; }
            if (x.Is("COLLATE")) { i++; continue; }
            if (ident && x.Is("PRIMARY")) { i++; continue; }
            if (x.Is("DEFAULT"))
            {
                int e = i + 1;
                if (rest[e].Is("(")) e = Tx.Match(rest, e) + 1;
                else { e++; if (e < rest.Count && rest[e].Is("(")) e = Tx.Match(rest, e) + 1; }
                var expr = Tx.Rewrite(Tx.Sl(rest, i + 1, e), this);
                sb.Append(" DEFAULT (").Append(Lex.Emit(expr)).Append(')'); i = e - 1; continue;
            }
            sb.Append(' ').Append(x);
        }
        return sb.ToString();
    }

    static List<Tok> Strip(List<Tok> d)
    {
        var o = new List<Tok>();
        for (int i = 0; i < d.Count; i++)
        {
            if (d[i].Is("CLUSTERED") || d[i].Is("NONCLUSTERED")) continue;
            if (d[i].Is("WITH") && i + 1 < d.Count && d[i + 1].Is("(")) { i = Tx.Match(d, i + 1); continue; }
            if (d[i].Is("ON") && i + 1 < d.Count && d[i + 1].IsName) { i++; continue; }
            o.Add(d[i]);
        }
        return o;
    }

    void CreateTable(List<Tok> t, Ctx c)
    {
        var (_, name) = TableName(t, 2, out int open);
        int close = Tx.Match(t, open);
        var defs = Tx.Sl(t, open + 1, close);
        Raw($"CREATE {(name[^1].V.StartsWith('#') ? "TEMP " : "")}TABLE {Lex.Emit(name)} ({ColumnDefs(defs, c, true)})");
        var id = Tx.SplitCommas(defs).FirstOrDefault(d => d.Any(x => x.Is("IDENTITY")));
        if (id == null) return;
        int j = 1; while (j < id.Count && !ColWords.Any(w => id[j].Is(w))) j++;
        var db = name.Count > 1 ? Lex.Emit(name.Take(1)) + "." : "";
        Raw($"CREATE TABLE IF NOT EXISTS {db}__tsql_identity(tbl TEXT COLLATE NOCASE, col TEXT COLLATE NOCASE, type TEXT); INSERT INTO {db}__tsql_identity VALUES(@t, @c, @y)",
            new() { ["@t"] = name[^1].V, ["@c"] = id[0].V, ["@y"] = Tx.TypeText(Tx.Sl(id, 1, j)) });
    }

    void MakeTemp(string tn, List<Tok> defs, Ctx c) => Raw($"DROP TABLE IF EXISTS temp.\"{tn}\"; CREATE TEMP TABLE \"{tn}\" ({ColumnDefs(defs, c, true)})");

    void CreateType(List<Tok> t)
    {
        var n = t[2]; int i = 3; while (i + 1 < t.Count && t[i].Is(".")) { n = t[i + 1]; i += 2; }
        int open = t.FindIndex(i, x => x.Is("(")); int close = Tx.Match(t, open);
        var defs = ColumnDefs(Tx.Sl(t, open + 1, close), cur, false);
        Raw("CREATE TABLE IF NOT EXISTS __tsql_types(name TEXT PRIMARY KEY COLLATE NOCASE, defs TEXT); INSERT OR REPLACE INTO __tsql_types VALUES(@n, @d)", new() { ["@n"] = n.V, ["@d"] = defs });
    }

    void CreateIndex(List<Tok> t, int ix, Ctx c)
    {
        bool uniq = Tx.Sl(t, 1, ix).Any(x => x.Is("UNIQUE"));
        var iname = t[ix + 1]; int on = ix + 2;
        var (schema, name) = TableName(t, on + 1, out int open);
        int close = Tx.Match(t, open);
        var cols = Tx.Rewrite(Tx.Sl(t, open + 1, close), this);
        var sb = new StringBuilder("CREATE ").Append(uniq ? "UNIQUE " : "").Append("INDEX ");
        if (schema != null) sb.Append(new Tok(K.QId, schema)).Append('.');
        sb.Append(new Tok(K.QId, iname.V)).Append(" ON ").Append(new Tok(K.QId, name[^1].V)).Append(" (").Append(Lex.Emit(cols)).Append(')');
        int w = Tx.Find(t, close + 1, t.Count, "WHERE");
        if (w > 0) sb.Append(" WHERE ").Append(Lex.Emit(Tx.Rewrite(Strip(Tx.Sl(t, w + 1, t.Count)), this)));
        Raw(sb.ToString());
    }

    void AlterAdd(List<Tok> t, int ad, Ctx c)
    {
        var (_, name) = TableName(t, 2, out _);
        foreach (var d in Tx.SplitCommas(Tx.Sl(t, ad + 1, t.Count)))
        {
            int df = Tx.Find(d, 0, d.Count, "DEFAULT"), fr = Tx.Find(d, 0, d.Count, "FOR");
            if (df >= 0 && fr > df && (d[0].Is("CONSTRAINT") || d[0].Is("DEFAULT"))) { SetDefault(name, d[fr + 1].V, Lex.Emit(Tx.Rewrite(Tx.Sl(d, df + 1, fr), this))); continue; }
            if (d.Count == 0 || d[0].Is("CONSTRAINT") || d[0].Is("PRIMARY") || d[0].Is("UNIQUE") || d[0].Is("FOREIGN") || d[0].Is("CHECK")) continue;
            var def = ColumnDef(d, c, null);
            var m = Regex.Match(def, @" DEFAULT \((.*)\)");
            bool volatileDefault = m.Success && Regex.IsMatch(m.Groups[1].Value, @"\w\s*\(");
            if (volatileDefault || (!m.Success && def.Contains("NOT NULL")))
            {
                def = def.Replace("NOT NULL", "").Replace(m.Success ? m.Value : "\u0001", "");
                Raw($"ALTER TABLE {Lex.Emit(name)} ADD COLUMN {def}");
                if (m.Success) Raw($"UPDATE {Lex.Emit(name)} SET {new Tok(K.QId, d[0].V)} = ({m.Groups[1].Value})");
            }
            else Raw($"ALTER TABLE {Lex.Emit(name)} ADD COLUMN {def}");
        }
    }

    // ALTER TABLE t ADD [CONSTRAINT x] DEFAULT (v) FOR col: SQLite cannot alter a column, so the stored CREATE TABLE text gets the default.
    void SetDefault(List<Tok> name, string col, string expr)
    {
        var db = name.Count > 1 ? name[0].V : "main";
        var sql = RawScalar($"SELECT sql FROM \"{db}\".sqlite_master WHERE type = 'table' AND name = @n COLLATE NOCASE", new() { ["@n"] = name[^1].V }) as string;
        var m = sql == null ? Match.Empty : Regex.Match(sql, "\"" + Regex.Escape(col.Replace("\"", "\"\"")) + "\"\\s+[^\\s,)]+(?<rest>[^,]*)", RegexOptions.IgnoreCase);
        if (!m.Success || m.Groups["rest"].Value.Contains(" DEFAULT ")) return;
        int at = m.Groups["rest"].Index;
        var v = Convert.ToInt64(RawScalar($"PRAGMA \"{db}\".schema_version"));
        Raw($"PRAGMA writable_schema=ON; UPDATE \"{db}\".sqlite_master SET sql = @s WHERE type = 'table' AND name = @n COLLATE NOCASE; PRAGMA writable_schema=OFF; PRAGMA \"{db}\".schema_version={v + 1};",
            new() { ["@s"] = sql[..at] + " DEFAULT (" + expr + ")" + sql[at..], ["@n"] = name[^1].V });
    }

    // ---- running one statement on SQLite ----
    // Variables become SQLite parameters (@v_name); table variables become their temp tables.
    (string, Dictionary<string, object>) Bind(List<Tok> rt, Ctx c)
    {
        var ps = new Dictionary<string, object>(); var o = new List<Tok>();
        foreach (var x in rt)
        {
            if (x.K != K.Var) { o.Add(x); continue; }
            var n = x.V.ToLowerInvariant(); string pn; object val;
            if (n.StartsWith("@@"))
            {
                // @@ERROR always reads 0 here, even after a failed statement, unlike SQL Server,
                // which gives the error number of the last statement. @@PROCID gives the
                // procedure's name instead of its integer object id, and @@SPID and @@SERVERNAME
                // are fixed values.
                val = n switch
                {
                    "@@rowcount" => RowCount, "@@identity" => ScopeId, "@@trancount" => (long)TranCount, "@@error" => 0L,
                    "@@procid" => c.Proc, "@@spid" => 51L, "@@servername" => "localhost", "@@version" => "SQL Server stand-in (SQLite)",
                    _ => throw new SqlErr(137, $"Must declare the scalar variable \"{x.V}\".")
                };
                pn = "@g_" + n[2..];
            }
            else
            {
                var v = Lookup(c, x.V);
                if (v.Table != null) { o.Add(new Tok(K.Id, "temp")); o.Add(new Tok(K.Sym, ".")); o.Add(new Tok(K.QId, v.Table)); continue; }
                pn = "@v_" + Regex.Replace(n[1..], @"[^a-z0-9_]", "_"); val = v.Val;
            }
            ps[pn] = val ?? DBNull.Value; o.Add(new Tok(K.Id, pn));
        }
        return (Lex.Emit(o), ps);
    }

    // Declared types of the columns that MIN/MAX/SUM items aggregate, from a LIMIT 0 probe of the same FROM/WHERE.
    void AggregateTypes(List<Tok> t, List<(string name, string hint, List<Tok> agg)> hints, Ctx c)
    {
        if (hints == null || !hints.Any(h => h.hint == null && h.agg != null)) return;
        int from = Tx.Find(t, 1, t.Count, "FROM"); if (from < 0) return;
        int end = Tx.Find(t, from, t.Count, "GROUP", "HAVING", "ORDER", "UNION"); if (end < 0) end = t.Count;
        var idx = hints.Select((h, i) => (h, i)).Where(x => x.h.hint == null && x.h.agg != null).ToList();
        var q = new List<Tok> { new(K.Id, "SELECT") };
        foreach (var (h, i) in idx) { if (q.Count > 1) q.Add(new Tok(K.Sym, ",")); q.AddRange(h.agg); }
        q.AddRange(Tx.Sl(t, from, end)); q.Add(new Tok(K.Id, "LIMIT")); q.Add(new Tok(K.Num, "0"));
        try
        {
            var (sql, ps) = Bind(Tx.Rewrite(q, this), c);
            using var cmd = Db.CreateCommand(); cmd.CommandText = sql;
            foreach (var kv in ps) cmd.Parameters.AddWithValue(kv.Key, kv.Value);
            using var rd = cmd.ExecuteReader();
            for (int k = 0; k < idx.Count; k++)
            {
                var d = rd.GetDataTypeName(k);
                if (d.Length > 0 && d != d.ToUpperInvariant()) hints[idx[k].i] = (hints[idx[k].i].name, d, null);
            }
        }
        catch (SqliteException) { }
    }

    public List<object[]> Run(List<Tok> t, Ctx c, bool capture, bool rewritten = false)
    {
        cur = c;
        var hints = t[0].Is("SELECT") ? Hints(t, c) : null;
        if (!capture && Out != null) AggregateTypes(t, hints, c);
        var rt = rewritten ? t : Tx.Rewrite(t.ToList(), this);
        var (sql, ps) = Bind(rt, c);
        for (int attempt = 0; ; attempt++)
        {
            try
            {
                using var cmd = Db.CreateCommand(); cmd.CommandText = sql;
                foreach (var kv in ps) cmd.Parameters.AddWithValue(kv.Key, kv.Value);
                using var rd = cmd.ExecuteReader();
                if (rd.FieldCount > 0)
                {
                    var rows = new List<object[]>();
                    while (rd.Read()) { var a = new object[rd.FieldCount]; rd.GetValues(a); rows.Add(a); }
                    RowCount = rows.Count;
                    if (capture || Out == null) return rows;
                    var cols = new List<Col>(); System.Data.DataTable st = null;
                    for (int i = 0; i < rd.FieldCount; i++)
                    {
                        var h = hints != null && hints.Count == rd.FieldCount ? hints[i] : (rd.GetName(i), null, null);
                        var decl = rd.GetDataTypeName(i);
                        if (decl == "INTEGER" && (st ??= rd.GetSchemaTable()).Rows[i]["BaseTableName"] is string bt && bt.Length > 0)
                            decl = IdentityType(st.Rows[i]["BaseCatalogName"] as string, bt, st.Rows[i]["BaseColumnName"] as string) ?? decl;
                        cols.Add(Types.Column(h.Item1, decl, h.Item2, rows, i));
                    }
                    Out.Rows(cols, rows); Out.Done(rows.Count, true, !NoCount);
                    return rows;
                }
                var k = t[0].V.ToUpperInvariant();
                if (k is "INSERT" or "UPDATE" or "DELETE" or "MERGE")
                {
                    RowCount = rd.RecordsAffected;
                    if (!NoCount) Out?.Done(RowCount, false, true);
                    // Any INSERT sets the scope identity from last_insert_rowid, even for a table
                    // with no identity column. SQL Server's SCOPE_IDENTITY only changes when a row
                    // is inserted into an identity column.
                    if (k == "INSERT") { rd.Close(); ScopeId = RawScalar("SELECT last_insert_rowid()") ?? DBNull.Value; }
                }
                return null;
            }
            catch (SqliteException e) when (attempt == 0 && e.Message.Contains("no such table") && RefreshSchemas()) { }
            catch (SqliteException e) { Console.Error.WriteLine($"[sql error] {e.Message}\n  {sql}"); throw Map(e); }
        }
    }

    string IdentityType(string db, string table, string col)
    {
        try { return RawScalar($"SELECT type FROM \"{(string.IsNullOrEmpty(db) ? "main" : db)}\".__tsql_identity WHERE tbl = @t AND col = @c", new() { ["@t"] = table, ["@c"] = col }) as string; }
        catch (SqliteException) { return null; }
    }

    static SqlErr Map(SqliteException e)
    {
        var m = e.Message; Match x;
        if ((x = Regex.Match(m, @"no such table: ([^'\s]+)")).Success) return new SqlErr(208, $"Invalid object name '{x.Groups[1].Value}'.");
        if ((x = Regex.Match(m, @"no such column: ([^'\s]+)")).Success) return new SqlErr(207, $"Invalid column name '{x.Groups[1].Value}'.");
        if ((x = Regex.Match(m, @"no such function: ([^'\s]+)")).Success) return new SqlErr(195, $"'{x.Groups[1].Value}' is not a recognized built-in function name.");
        if (m.Contains("UNIQUE constraint failed")) return new SqlErr(2627, "Violation of UNIQUE KEY constraint. Cannot insert duplicate key. (" + m + ")", 14);
        if ((x = Regex.Match(m, @"NOT NULL constraint failed: ([^'\s]+)")).Success) return new SqlErr(515, $"Cannot insert the value NULL into column '{x.Groups[1].Value}'; column does not allow nulls. INSERT fails.");
        if (m.Contains("already exists")) return new SqlErr(2714, "There is already an object named in the database. (" + m + ")");
        if (m.Contains("syntax error")) return new SqlErr(102, "Incorrect syntax. (" + m + ")", 15);
        x = Regex.Match(m, @"^SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline);
        return new SqlErr(m.Contains("Conversion failed") ? 245 : 50000, x.Success ? x.Groups[1].Value : m);
    }

    // MIN(col) / MAX(col) / SUM(col), also inside ISNULL(..., x): the column reference, else null.
    static List<Tok> AggColumn(List<Tok> e)
    {
        if (e.Count > 3 && e[0].Is("ISNULL") && e[1].Is("(") && Tx.Match(e, 1) == e.Count - 1) return AggColumn(Tx.SplitCommas(Tx.Sl(e, 2, e.Count - 1))[0]);
        if (e.Count < 4 || !(e[0].Is("MIN") || e[0].Is("MAX") || e[0].Is("SUM")) || !e[1].Is("(") || Tx.Match(e, 1) != e.Count - 1) return null;
        var inner = Tx.Sl(e, 2, e.Count - 1);
        return inner.Count % 2 == 1 && inner.Where((x, i) => i % 2 == 0 ? x.IsName : x.Is(".")).Count() == inner.Count ? inner : null;
    }

    static string Hint(List<Tok> e, Ctx c)
    {
        if (e.Count == 0) return null;
        var f = e[0]; bool call = e.Count > 2 && e[1].Is("(") && Tx.Match(e, 1) == e.Count - 1;
        if (e.Count == 1) return f.K switch { K.Var => c.V.TryGetValue(f.V, out var v) ? v.Type : null, K.Num => f.V.Contains('.') ? "float" : "int", K.Str => "nvarchar", _ => null };
        if (e.Count == 2 && f.Is("-") && e[1].K == K.Num) return e[1].V.Contains('.') ? "float" : "int";
        if (e.Count > 1 && e[0].Is("(") && Tx.Match(e, 0) == e.Count - 1 && !e[1].Is("SELECT")) return Hint(Tx.Sl(e, 1, e.Count - 1), c);
        if (f.Is("ROW_NUMBER") || f.Is("RANK") || f.Is("DENSE_RANK")) return "bigint";
        if (!call) return null;
        var args = Tx.SplitCommas(Tx.Sl(e, 2, e.Count - 1));
        if (f.Is("CAST")) { int asx = Tx.Find(e, 2, e.Count - 1, "AS"); return asx > 0 ? Tx.TypeText(Tx.Sl(e, asx + 1, e.Count - 1)) : null; }
        if (f.Is("CONVERT")) return Tx.TypeText(args[0]);
        if (f.Is("COUNT") || f.Is("LEN") || f.Is("ISNUMERIC") || f.Is("CHARINDEX") || f.Is("DATEDIFF") || f.Is("DATEPART")) return "int";
        if (f.Is("ROW_NUMBER") || f.Is("COUNT_BIG")) return "bigint";
        if (f.Is("GETDATE") || f.Is("DATEADD") || f.Is("SYSDATETIME")) return "datetime";
        if (f.Is("MAX") || f.Is("MIN") || f.Is("SUM")) return Hint(args[0], c);
        if (f.Is("ISNULL") || f.Is("COALESCE")) return args.Select(a => Hint(a, c)).FirstOrDefault(x => x != null && x != "int");
        if (f.Is("QUOTENAME") || f.Is("LTRIM") || f.Is("RTRIM") || f.Is("LOWER") || f.Is("UPPER") || f.Is("LEFT") || f.Is("RIGHT") || f.Is("SUBSTRING") || f.Is("REPLACE")) return "nvarchar";
        return null;
    }

    // (name, type hint) for each item of the outer select list, or null when it cannot tell.
    List<(string name, string hint, List<Tok> agg)> Hints(List<Tok> t, Ctx c)
    {
        int a = 1; if (a < t.Count && (t[a].Is("DISTINCT") || t[a].Is("ALL"))) a++;
        if (a < t.Count && t[a].Is("TOP")) a += t[a + 1].Is("(") ? Tx.Match(t, a + 1) - a + 1 : 2;
        int end = Tx.Find(t, a, t.Count, "FROM", "INTO", "WHERE", "GROUP", "ORDER", "UNION", "EXCEPT", "INTERSECT"); if (end < 0) end = t.Count;
        var r = new List<(string, string, List<Tok>)>();
        foreach (var it in Tx.SplitCommas(Tx.Sl(t, a, end)))
        {
            if (it.Count == 0 || it[^1].Is("*")) return null;
            var e = it; string name = null;
            if (e.Count > 2 && e[^2].Is("AS")) { name = e[^1].V; e = Tx.Sl(e, 0, e.Count - 2); }
            else if (e.Count > 1 && e[^1].IsName && !e[^1].Is("END") && !e[^2].Is(".") && (e[^2].Is(")") || e[^2].IsName || e[^2].K is K.Str or K.Num or K.Var)) { name = e[^1].V; e = Tx.Sl(e, 0, e.Count - 1); }
            else if (e.Count > 2 && e[0].IsName && e[1].Is("=")) { name = e[0].V; e = Tx.Sl(e, 2, e.Count); }
            if (name == null) name = e.Count % 2 == 1 && e.Where((x, i) => i % 2 == 0 ? x.IsName : x.Is(".")).Count() == e.Count ? e[^1].V : "";
            r.Add((name, Hint(e, c), AggColumn(e)));
        }
        return r;
    }
}

// Result column types: from the declared column type, else a CAST/CONVERT hint, else the values.
static class Types
{
    public static readonly byte[] Coll = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
    static readonly Regex DtRx = new(@"^\d{4}-\d{2}-\d{2}[ T]\d{2}:\d{2}(:\d{2}(\.\d+)?)?$");

    public static Col Column(string name, string decl, string hint, List<object[]> rows, int i)
    {
        string type = decl != null && decl.Length > 0 && decl != decl.ToUpperInvariant() || decl == "integer" ? decl : hint;
        if (type == null || type == "table")
        {
            bool any = false, allInt = true, allNum = true, allDt = true, small = true;
            foreach (var r in rows)
            {
                var v = r[i]; if (v is DBNull) continue; any = true;
                if (v is long l) { allDt = false; if (l < int.MinValue || l > int.MaxValue) small = false; }
                else if (v is double) { allInt = false; allDt = false; }
                else { allInt = allNum = false; if (!(v is string s && DtRx.IsMatch(s))) allDt = false; }
            }
            type = !any ? "nvarchar" : allInt ? (small ? "int" : "bigint") : allNum ? "float" : allDt ? "datetime" : "nvarchar";
        }
        var ti = ForType(type);
        if (!rows.All(r => Fits(ti, r[i]))) ti = ForType("nvarchar");
        for (int r = 0; r < rows.Count; r++) rows[r][i] = ToClr(ti, rows[r][i]);
        if (ti.T == 0xE7 && ti.Len != 0xFFFF && rows.Select(r => r[i] is string s ? s.Length : 0).DefaultIfEmpty(0).Max() is int longest && longest * 2 > ti.Len)
            ti.Len = longest > 4000 ? 0xFFFF : 8000;
        if (name != null && (name.Length > 128 || name.IndexOfAny("()'+*/".ToCharArray()) >= 0)) name = "";
        return new Col { Name = name ?? "", Ti = ti };
    }

    public static TI ForType(string type)
    {
        var parts = type.ToLowerInvariant().Split(new[] { '_', '(', ')', ',' }, StringSplitOptions.RemoveEmptyEntries);
        var b = parts.Length > 0 ? parts[0] : "";
        int Arg(int k, int dflt) => parts.Length > k && int.TryParse(parts[k], out var x) ? x : dflt;
        switch (b)
        {
            case "bigint": case "integer": return new TI { T = 0x26, Len = 8 };
            case "int": return new TI { T = 0x26, Len = 4 };
            case "smallint": return new TI { T = 0x26, Len = 2 };
            case "tinyint": return new TI { T = 0x26, Len = 1 };
            case "bit": return new TI { T = 0x68, Len = 1 };
            case "float": case "real": case "double": return new TI { T = 0x6D, Len = 8 };
            case "decimal": case "numeric": case "dec": return Dec(Arg(1, 18), Arg(2, 0));
            case "money": return Dec(19, 4);
            case "smallmoney": return Dec(10, 4);
            case "datetime": case "datetime2": case "smalldatetime": case "date": return new TI { T = 0x6F, Len = 8 };
            case "varbinary": case "binary": case "image": return new TI { T = 0xA5, Len = parts.Contains("max") ? 0xFFFF : 8000 };
            default: int n = Arg(1, 0); return new TI { T = 0xE7, Len = parts.Contains("max") ? 0xFFFF : n > 0 && n <= 4000 ? n * 2 : 8000, Coll = Coll };
        }
    }
    static TI Dec(int p, int s) { p = Math.Clamp(p, 1, 38); return new TI { T = 0x6A, Prec = (byte)p, Scale = (byte)Math.Min(s, p), Len = p <= 9 ? 5 : p <= 19 ? 9 : p <= 28 ? 13 : 17 }; }

    static bool Fits(TI ti, object v)
    {
        if (v is DBNull) return true;
        try { ToClr(ti, v); return true; } catch { return false; }
    }

    public static object ToClr(TI ti, object v)
    {
        if (v is DBNull || v == null) return DBNull.Value;
        switch (ti.T)
        {
            case 0x26:
                long l = v is long x ? x : v is double d && d == Math.Floor(d) ? (long)d : long.Parse(Conv.Str(v).Trim(), CultureInfo.InvariantCulture);
                if (ti.Len == 4) return checked((int)l); if (ti.Len == 2) return checked((short)l); if (ti.Len == 1) return checked((byte)l);
                return l;
            case 0x68: return v is string s ? (s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase) ? true : s == "0" || s.Equals("false", StringComparison.OrdinalIgnoreCase) ? false : throw new FormatException()) : Convert.ToDouble(v) != 0;
            case 0x6D: return v is string s2 ? double.Parse(s2, CultureInfo.InvariantCulture) : Convert.ToDouble(v);
            case 0x6A: return Math.Round(v is string s3 ? decimal.Parse(s3, NumberStyles.Float, CultureInfo.InvariantCulture) : Convert.ToDecimal(v), ti.Scale);
            case 0x6F: return Conv.Date(v) ?? throw new FormatException();
            case 0xA5: return v is byte[] bb ? bb : Encoding.UTF8.GetBytes(Conv.Str(v));
            default: return Conv.Str(v);
        }
    }
}

static class Conv
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    public static string Fmt(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);
    public static string Str(object v) => v switch
    {
        null or DBNull => null, string s => s, double d => d.ToString("R", Inv), decimal m => m.ToString(Inv),
        byte[] b => Encoding.UTF8.GetString(b), DateTime dt => Fmt(dt), bool bo => bo ? "1" : "0", _ => Convert.ToString(v, Inv)
    };
    static readonly string[] DateFormats = { "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd", "yyyy-MM-dd HH:mm:ss.fffffff", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss" };
    public static DateTime? Date(object v)
    {
        if (v is DateTime dt) return dt;
        var s = v as string; if (s == null) return null;
        s = s.Trim();
        if (DateTime.TryParseExact(s, DateFormats, Inv, DateTimeStyles.None, out var d)) return d;
        return DateTime.TryParse(s, Inv, DateTimeStyles.None, out d) ? d : null;
    }
    // .NET value from TDS -> value SQLite stores.
    public static object Norm(object v) => v switch
    {
        null or DBNull => DBNull.Value, bool b => b ? 1L : 0L, byte or short or int or long or sbyte or ushort or uint => Convert.ToInt64(v),
        decimal m => m == Math.Truncate(m) && Math.Abs(m) < long.MaxValue ? (object)(long)m : (double)m,
        float f => (double)f, DateTime d => Fmt(d), Guid g => g.ToString().ToUpperInvariant(), _ => v
    };

    static string Base(string type) => new string((type ?? "").ToLowerInvariant().TakeWhile(char.IsLetter).ToArray());

    // CAST / CONVERT / assignment to a declared type.
    public static object To(string type, object v, long style = -1)
    {
        v = Norm(v);
        if (v is DBNull || string.IsNullOrEmpty(type) || type == "table") return v;
        var b = Base(type);
        var m = Regex.Match(type, @"\((\w+)(?:,(\d+))?\)");
        switch (b)
        {
            case "int": case "bigint": case "smallint": case "tinyint":
                if (v is long) return v;
                if (v is double d) return (long)Math.Truncate(d);
                var s = Str(v).Trim();
                if (s.Length == 0) return 0L; // SQL Server converts '' to 0
                if (long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, out var l)) return l;
                // A decimal string such as '1.5' converts to bigint, smallint or tinyint here by
                // truncating to 1; only int rejects it. SQL Server rejects a string with a
                // fractional part for every integer type.
                if (decimal.TryParse(s, NumberStyles.Float, Inv, out var dm) && b != "int") return (long)Math.Truncate(dm);
                throw new SqlErr(245, $"Conversion failed when converting the nvarchar value '{s}' to data type {b}.");
            case "bit":
                if (v is string bs) return bs.Trim().Equals("true", StringComparison.OrdinalIgnoreCase) ? 1L : bs.Trim().Equals("false", StringComparison.OrdinalIgnoreCase) ? 0L : To("float", bs) is double bd && bd != 0 ? 1L : 0L;
                return Convert.ToDouble(v, Inv) != 0 ? 1L : 0L;
            case "decimal": case "numeric": case "dec": case "money": case "smallmoney":
                {
                    int scale = b.Contains("money") ? 4 : m.Success && m.Groups[2].Success ? int.Parse(m.Groups[2].Value) : 0;
                    decimal x = v is string ds ? (decimal.TryParse(ds.Trim(), NumberStyles.Float, Inv, out var q) ? q : throw new SqlErr(8114, $"Error converting data type nvarchar to {b}.")) : Convert.ToDecimal(v, Inv);
                    return Norm(Math.Round(x, scale, MidpointRounding.AwayFromZero));
                }
            case "float": case "real":
                if (v is string fs) return double.TryParse(fs.Trim(), NumberStyles.Float, Inv, out var fd) ? fd : throw new SqlErr(8114, "Error converting data type nvarchar to float.");
                return Convert.ToDouble(v, Inv);
            case "datetime": case "datetime2": case "smalldatetime": case "date":
                {
                    var d2 = Date(v) ?? throw new SqlErr(241, "Conversion failed when converting date and/or time from character string.");
                    return b == "date" ? d2.ToString("yyyy-MM-dd", Inv) : Fmt(d2);
                }
            case "char": case "varchar": case "nchar": case "nvarchar": case "text": case "ntext": case "sysname":
                {
                    string s2 = Str(v);
                    if (style >= 0 && v is string && Date(v) is DateTime dt) s2 = Styled(dt, style);
                    int len = !m.Success ? (b.Contains("text") ? int.MaxValue : 30) : m.Groups[1].Value.Equals("max", StringComparison.OrdinalIgnoreCase) ? int.MaxValue : int.Parse(m.Groups[1].Value);
                    return s2.Length > len ? s2[..len] : s2;
                }
            default: return v;
        }
    }

    static string Styled(DateTime d, long style) => style switch
    {
        0 or 100 => $"{d.ToString("MMM", Inv)} {d.Day,2} {d.Year} {(d.Hour % 12 == 0 ? 12 : d.Hour % 12),2}:{d.Minute:00}{(d.Hour < 12 ? "AM" : "PM")}",
        120 or 20 => d.ToString("yyyy-MM-dd HH:mm:ss", Inv),
        121 or 21 => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
        23 => d.ToString("yyyy-MM-dd", Inv),
        108 or 8 => d.ToString("HH:mm:ss", Inv),
        111 => d.ToString("yyyy/MM/dd", Inv),
        112 => d.ToString("yyyyMMdd", Inv),
        101 => d.ToString("MM/dd/yyyy", Inv),
        103 => d.ToString("dd/MM/yyyy", Inv),
        126 => d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv),
        _ => Fmt(d)
    };
}

// SQLite functions that stand in for T-SQL built-ins.
static class Fn
{
    static readonly ConcurrentDictionary<string, Regex> LikeCache = new();
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    public static void Register(SqliteConnection c, Sess s)
    {
        c.CreateCollation("tsql", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), StringComparison.OrdinalIgnoreCase));
        c.CreateFunction<object, object, object>("like", (p, v) => Like(p, v, null));
        c.CreateFunction<object, object, object, object>("like", (p, v, e) => Like(p, v, e));
        void F(string name, Func<object[], object> f) => c.CreateFunction(name, f);
        F("getdate", a => Conv.Fmt(DateTime.Now));
        F("sysdatetime", a => Conv.Fmt(DateTime.Now));
        F("getutcdate", a => Conv.Fmt(DateTime.UtcNow));
        F("scope_identity", a => s.ScopeId);
        // ErrMsg and ErrNum keep the last caught error after the CATCH block ends, so these
        // functions still return it outside CATCH. SQL Server's ERROR_MESSAGE and ERROR_NUMBER
        // return NULL outside a CATCH block.
        F("error_message", a => s.ErrMsg);
        F("error_number", a => (long)s.ErrNum);
        F("newid", a => Guid.NewGuid().ToString().ToUpperInvariant());
        F("len", a => Conv.Str(a[0]) is string x ? (long)x.TrimEnd(' ').Length : DBNull.Value);
        F("tsql_left", a => Conv.Str(a[0]) is string x && a[1] is not DBNull ? x[..(int)Math.Clamp(Convert.ToInt64(a[1]), 0, x.Length)] : DBNull.Value);
        F("tsql_right", a => Conv.Str(a[0]) is string x && a[1] is not DBNull ? x[(x.Length - (int)Math.Clamp(Convert.ToInt64(a[1]), 0, x.Length))..] : DBNull.Value);
        F("charindex", a =>
        {
            if (a[0] is DBNull || a[1] is DBNull) return DBNull.Value;
            int st = a.Length > 2 && a[2] is not DBNull ? Math.Max(0, (int)Convert.ToInt64(a[2]) - 1) : 0;
            var h = Conv.Str(a[1]); return st > h.Length ? 0L : (long)(h.IndexOf(Conv.Str(a[0]), st, StringComparison.OrdinalIgnoreCase) + 1);
        });
        F("quotename", a => Conv.Str(a[0]) is string x ? "[" + x.Replace("]", "]]") + "]" : DBNull.Value);
        // SCHEMA_NAME ignores its argument and always gives dbo in this stub, unlike SQL Server,
        // which returns the name of the schema whose id is passed.
        F("schema_name", a => "dbo");
        // OBJECT_NAME returns its argument unchanged here, unlike SQL Server, which looks up the
        // object id and returns that object's name.
        F("object_name", a => a[0]);
        F("db_name", a => s.DbName);
        F("isnumeric", a => a[0] is long or double ? 1L : Conv.Str(a[0]) is string x && (double.TryParse(x.Trim(), NumberStyles.Float | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol, Inv, out _) || x.Trim() is "+" or "-" or "." or "$") ? 1L : 0L);
        F("replicate", a => Conv.Str(a[0]) is string x ? string.Concat(Enumerable.Repeat(x, (int)Math.Max(0, Convert.ToInt64(a[1])))) : DBNull.Value);
        F("space", a => new string(' ', (int)Math.Max(0, Convert.ToInt64(a[0]))));
        F("ceiling", a => a[0] is DBNull ? DBNull.Value : a[0] is long ? a[0] : Math.Ceiling(Convert.ToDouble(a[0])));
        F("floor", a => a[0] is DBNull ? DBNull.Value : a[0] is long ? a[0] : Math.Floor(Convert.ToDouble(a[0])));
        F("year", a => Conv.Date(a[0]) is DateTime d ? d.Year : DBNull.Value);
        F("month", a => Conv.Date(a[0]) is DateTime d ? d.Month : DBNull.Value);
        F("day", a => Conv.Date(a[0]) is DateTime d ? d.Day : DBNull.Value);
        F("tsql_convert", a => Conv.To((string)a[0], a[1], a.Length > 2 && a[2] is long st ? st : -1));
        F("tsql_try_convert", a => { try { return Conv.To((string)a[0], a[1], a.Length > 2 && a[2] is long st ? st : -1); } catch (Exception) { return DBNull.Value; } });
        F("dateadd", a =>
        {
            if (a[1] is DBNull || Conv.Date(a[2]) is not DateTime d) return DBNull.Value;
            var n = Convert.ToDouble(a[1], Inv); int i = (int)n;
            // Part maps dy and dw to dayofyear and weekday, which this switch lacks, so DATEADD
            // with them throws error 155. SQL Server accepts dayofyear and weekday in DATEADD and
            // adds days for both.
            return Conv.Fmt(Part((string)a[0]) switch
            {
                "year" => d.AddYears(i), "quarter" => d.AddMonths(3 * i), "month" => d.AddMonths(i), "week" => d.AddDays(7 * i),
                "day" => d.AddDays(i), "hour" => d.AddHours(i), "minute" => d.AddMinutes(i), "second" => d.AddSeconds(i),
                "millisecond" => d.AddMilliseconds(i), _ => throw new SqlErr(155, $"'{a[0]}' is not a recognized dateadd option.")
            });
        });
        F("datediff", a =>
        {
            if (Conv.Date(a[1]) is not DateTime x || Conv.Date(a[2]) is not DateTime y) return DBNull.Value;
            long Tr(DateTime d, long unit) => d.Ticks / unit;
            return Part((string)a[0]) switch
            {
                "year" => (long)(y.Year - x.Year), "quarter" => (long)((y.Year * 4 + (y.Month - 1) / 3) - (x.Year * 4 + (x.Month - 1) / 3)),
                "month" => (long)(y.Year * 12 + y.Month - x.Year * 12 - x.Month), "week" => (Tr(y, TimeSpan.TicksPerDay) + 1) / 7 - (Tr(x, TimeSpan.TicksPerDay) + 1) / 7,
                "day" => Tr(y, TimeSpan.TicksPerDay) - Tr(x, TimeSpan.TicksPerDay), "hour" => Tr(y, TimeSpan.TicksPerHour) - Tr(x, TimeSpan.TicksPerHour),
                "minute" => Tr(y, TimeSpan.TicksPerMinute) - Tr(x, TimeSpan.TicksPerMinute), "second" => Tr(y, TimeSpan.TicksPerSecond) - Tr(x, TimeSpan.TicksPerSecond),
                "millisecond" => Tr(y, TimeSpan.TicksPerMillisecond) - Tr(x, TimeSpan.TicksPerMillisecond),
                _ => throw new SqlErr(155, $"'{a[0]}' is not a recognized datediff option.")
            };
        });
        F("datepart", a =>
        {
            if (Conv.Date(a[1]) is not DateTime d) return DBNull.Value;
            return (long)(Part((string)a[0]) switch
            {
                "year" => d.Year, "quarter" => (d.Month - 1) / 3 + 1, "month" => d.Month, "day" => d.Day, "dayofyear" => d.DayOfYear,
                "weekday" => (int)d.DayOfWeek + 1, "hour" => d.Hour, "minute" => d.Minute, "second" => d.Second, "millisecond" => d.Millisecond,
                _ => throw new SqlErr(155, $"'{a[0]}' is not a recognized datepart option.")
            });
        });
    }

    static string Part(string p) => p.ToLowerInvariant() switch
    {
        "yy" or "yyyy" or "year" => "year", "qq" or "q" or "quarter" => "quarter", "mm" or "m" or "month" => "month",
        "dy" or "y" or "dayofyear" => "dayofyear", "dd" or "d" or "day" => "day", "wk" or "ww" or "week" => "week",
        "dw" or "weekday" => "weekday", "hh" or "hour" => "hour", "mi" or "n" or "minute" => "minute",
        "ss" or "s" or "second" => "second", "ms" or "millisecond" => "millisecond", var x => x
    };

    // T-SQL LIKE: %, _, [abc], [a-z], [^...], case-insensitive.
    static object Like(object pat, object val, object esc)
    {
        if (pat is null or DBNull || val is null or DBNull) return DBNull.Value;
        string p = Conv.Str(pat), e = esc is DBNull or null ? null : Conv.Str(esc);
        var rx = LikeCache.GetOrAdd(p + "\u0001" + e, _ =>
        {
            var sb = new StringBuilder("^");
            for (int i = 0; i < p.Length; i++)
            {
                char ch = p[i];
                if (e != null && ch == e[0] && i + 1 < p.Length) { sb.Append(Regex.Escape(p[++i].ToString())); continue; }
                if (ch == '%') sb.Append(".*");
                else if (ch == '_') sb.Append('.');
                else if (ch == '[' && p.IndexOf(']', i + 1) is int j && j > i + 1)
                {
                    var cls = p.Substring(i + 1, j - i - 1); bool neg = cls.StartsWith('^'); if (neg) cls = cls[1..];
                    sb.Append('[').Append(neg ? "^" : "").Append(cls.Replace("\\", "\\\\").Replace("[", "\\[")).Append(']'); i = j;
                }
                else sb.Append(Regex.Escape(ch.ToString()));
            }
            return new Regex(sb.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);
        });
        return rx.IsMatch(Conv.Str(val)) ? 1L : 0L;
    }
}
