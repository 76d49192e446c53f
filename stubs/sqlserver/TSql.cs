// Plain stand-in for SQL Server (not the real thing): T-SQL tokens, statement parsing and the
// small rewrites that map the project's T-SQL onto SQLite.
using System.Text;

/// <summary>
/// Turns T-SQL text into SQLite text. Lex.Run splits the source into tokens, and Parser groups them
/// into blocks, IF, WHILE and TRY statements and plain statements. Tx.Rewrite passes each plain
/// statement's tokens through Cleanup, Apply, UpdateDelete, Top, Plus and Funcs, in that order, and
/// Lex.Emit then joins the tokens back together with single spaces. Parser moves one shared
/// position through the token list, so each nested call continues where the previous one stopped.
/// During the rewrite, the session object supplies variable types, object ids and column lengths,
/// and SqlErr is thrown for input the parser or the rewrites cannot match.
/// </summary>
enum K { Id, QId, Str, Num, Var, Op, Sym }

class Tok
{
    public K K; public string V;
    public Tok(K k, string v) { K = k; V = v; }
    public bool Is(string s) => K != K.Str && K != K.QId && K != K.Var && string.Equals(V, s, StringComparison.OrdinalIgnoreCase);
    public bool IsName => K == K.Id || K == K.QId;
    public override string ToString() => K switch
    {
        K.QId => "\"" + V.Replace("\"", "\"\"") + "\"",
        K.Str => "'" + V.Replace("'", "''") + "'",
        _ => V
    };
}

static class Lex
{
    public static List<Tok> Run(string s)
    {
        var r = new List<Tok>(); int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*') { int e = s.IndexOf("*/", i + 2); i = e < 0 ? n : e + 2; continue; }
            // The N prefix is dropped, so N'..' gives the same string token as '..', while SQL
            // Server types a prefixed literal as nvarchar instead of varchar.
            if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; c = '\''; }
            if (c == '\'' || c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : c; var sb = new StringBuilder(); i++;
                while (i < n)
                {
                    if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; continue; } i++; break; }
                    sb.Append(s[i++]);
                }
                r.Add(new Tok(c == '\'' ? K.Str : K.QId, sb.ToString())); continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                int st = i; while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '.' || ((s[i] == '+' || s[i] == '-') && (s[i - 1] == 'e' || s[i - 1] == 'E')))) i++;
                r.Add(new Tok(K.Num, s.Substring(st, i - st))); continue;
            }
            if (c == '@' || char.IsLetter(c) || c == '_' || c == '#')
            {
                int st = i; i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                var w = s.Substring(st, i - st);
                r.Add(new Tok(c == '@' ? K.Var : K.Id, w)); continue;
            }
            if ("(),.;".IndexOf(c) >= 0) { r.Add(new Tok(K.Sym, c.ToString())); i++; continue; }
            string two = i + 1 < n ? s.Substring(i, 2) : "";
            if (two is "<=" or ">=" or "<>" or "!=" or "||" or "!<" or "!>" or "+=" or "-=") { r.Add(new Tok(K.Op, two)); i += 2; continue; }
            r.Add(new Tok(K.Op, c.ToString())); i++;
        }
        return r;
    }

    public static string Emit(IEnumerable<Tok> t) => string.Join(" ", t.Select(x => x.ToString()));
}

abstract class Stmt { }
class Blk : Stmt { public List<Stmt> L = new(); }
class IfS : Stmt { public List<Tok> Cond; public Stmt Then, Else; }
class WhileS : Stmt { public List<Tok> Cond; public Stmt Body; }
class TryS : Stmt { public Blk Try = new(), Catch = new(); }
class Sq : Stmt { public List<Tok> T; }

class Parser
{
    static readonly HashSet<string> Starts = new(StringComparer.OrdinalIgnoreCase) {
        "SELECT","INSERT","UPDATE","DELETE","IF","ELSE","BEGIN","END","DECLARE","SET","CREATE","ALTER","DROP",
        "EXEC","EXECUTE","RETURN","PRINT","USE","TRUNCATE","WHILE","RAISERROR","THROW","COMMIT","ROLLBACK",
        "SAVE","WITH","MERGE","BREAK","CONTINUE" };
    readonly List<Tok> t; int p;
    public Parser(List<Tok> toks) { t = toks; }
    bool At(string s, int o = 0) => p + o < t.Count && t[p + o].Is(s);

    public Blk All()
    {
        var b = new Blk();
        while (true) { while (At(";")) p++; if (p >= t.Count) break; var s = One(); if (s != null) b.L.Add(s); else p++; }
        return b;
    }

    Blk Until(string end, string second)
    {
        var b = new Blk();
        while (true)
        {
            while (At(";")) p++;
            if (p >= t.Count) throw new SqlErr(102, "Incorrect syntax near the end of the batch: missing END.");
            if (At(end) && (second == null || At(second, 1))) { p += second == null ? 1 : 2; return b; }
            var s = One(); if (s == null) throw new SqlErr(156, "Incorrect syntax near the keyword '" + t[p].V + "'.");
            b.L.Add(s);
        }
    }

    Stmt One()
    {
        while (At(";")) p++;
        if (p >= t.Count || At("END") || At("ELSE")) return null;
        if (At("BEGIN") && !At("TRAN", 1) && !At("TRANSACTION", 1))
        {
            if (At("TRY", 1))
            {
                p += 2; var ts = new TryS(); ts.Try = Until("END", "TRY");
                while (At(";")) p++;
                if (At("BEGIN") && At("CATCH", 1)) { p += 2; ts.Catch = Until("END", "CATCH"); }
                return ts;
            }
            p++; return Until("END", null);
        }
        if (At("IF") || At("WHILE"))
        {
            bool isIf = At("IF"); p++;
            var cond = Collect(true);
            var then = One() ?? throw new SqlErr(102, "Incorrect syntax near 'IF'.");
            if (!isIf) return new WhileS { Cond = cond, Body = then };
            int save = p; while (At(";")) p++;
            Stmt els = null;
            if (At("ELSE")) { p++; els = One(); } else p = save;
            return new IfS { Cond = cond, Then = then, Else = els };
        }
        return new Sq { T = Collect(false) };
    }

    // Collects a condition (up to the statement that follows it) or one plain statement.
    List<Tok> Collect(bool cond)
    {
        int st = p, depth = 0, cased = 0; string kind = cond ? "" : t[p].V.ToUpperInvariant();
        bool seenSel = kind == "SELECT", seenSet = false; if (!cond) p++;
        while (p < t.Count)
        {
            var x = t[p];
            if (x.Is("(")) depth++;
            else if (x.Is(")")) depth--;
            else if (depth == 0 && x.K == K.Id)
            {
                if (x.Is("CASE")) cased++;
                else if (x.Is("END")) { if (cased > 0) cased--; else break; }
                else if (x.Is("ELSE") && cased == 0) break;
                else if (x.Is("VALUES")) seenSel = true;
                else if (Starts.Contains(x.V) && cased == 0)
                {
                    var prev = p > st ? t[p - 1] : null;
                    if (cond) break;
                    if (x.Is("SELECT") && prev != null && (prev.Is("UNION") || prev.Is("ALL") || prev.Is("EXCEPT") || prev.Is("INTERSECT"))) { }
                    else if (kind == "WITH" && (x.Is("SELECT") || x.Is("INSERT") || x.Is("UPDATE") || x.Is("DELETE"))) { kind = x.V.ToUpperInvariant(); seenSel = kind != "INSERT"; }
                    else if (x.Is("SELECT") && kind == "INSERT" && !seenSel) seenSel = true;
                    else if (x.Is("SET") && kind == "UPDATE" && !seenSet) seenSet = true;
                    else if (x.Is("WITH") && p + 1 < t.Count && t[p + 1].Is("(")) { }
                    else if (x.Is("WITH") && kind == "CREATE") { }
                    else if ((kind == "BEGIN" || kind == "COMMIT" || kind == "ROLLBACK") && p == st + 1) { }
                    else break;
                }
            }
            else if (depth == 0 && x.Is(";")) break;
            p++;
        }
        var r = t.GetRange(st, p - st);
        if (!cond && p < t.Count && t[p].Is(";")) p++;
        return r;
    }
}

static class Tx
{
    public static int Match(List<Tok> t, int open)
    {
        int d = 0;
        for (int i = open; i < t.Count; i++) { if (t[i].Is("(")) d++; else if (t[i].Is(")") && --d == 0) return i; }
        throw new SqlErr(102, "Incorrect syntax: missing ')'.");
    }
    public static int MatchBack(List<Tok> t, int close)
    {
        int d = 0;
        for (int i = close; i >= 0; i--) { if (t[i].Is(")")) d++; else if (t[i].Is("(") && --d == 0) return i; }
        return 0;
    }
    // Index of the first depth-0 token equal to any of words, from start to end (exclusive); -1 if none.
    public static int Find(List<Tok> t, int start, int end, params string[] words)
    {
        int d = 0;
        for (int i = start; i < end; i++)
        {
            if (t[i].Is("(")) d++; else if (t[i].Is(")")) d--;
            else if (d == 0 && words.Any(w => t[i].Is(w))) return i;
        }
        return -1;
    }
    public static List<List<Tok>> SplitCommas(List<Tok> t)
    {
        var r = new List<List<Tok>>(); var cur = new List<Tok>(); int d = 0;
        foreach (var x in t)
        {
            if (x.Is("(")) d++; else if (x.Is(")")) d--;
            if (d == 0 && x.Is(",")) { r.Add(cur); cur = new(); } else cur.Add(x);
        }
        if (cur.Count > 0) r.Add(cur);
        return r;
    }
    public static List<Tok> Sl(List<Tok> t, int a, int b) => t.GetRange(a, Math.Max(0, b - a));
    static Tok Id(string v) => new Tok(K.Id, v);
    static Tok S(string v) => new Tok(K.Sym, v);
    public static readonly string[] TextTypes = { "char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname", "xml", "uniqueidentifier" };
    public static bool IsTextType(string type)
    {
        if (type == null) return false;
        var b = new string(type.ToLowerInvariant().TakeWhile(char.IsLetter).ToArray());
        return TextTypes.Contains(b);
    }
    static readonly HashSet<string> Hints = new(StringComparer.OrdinalIgnoreCase) {
        "NOLOCK","UPDLOCK","HOLDLOCK","ROWLOCK","READPAST","TABLOCK","TABLOCKX","XLOCK","PAGLOCK","NOWAIT",
        "SERIALIZABLE","READCOMMITTED","REPEATABLEREAD","READUNCOMMITTED","INDEX","FORCESEEK" };
    static readonly HashSet<string> TextFuncs = new(StringComparer.OrdinalIgnoreCase) {
        "QUOTENAME","LTRIM","RTRIM","TRIM","LEFT","RIGHT","SUBSTRING","REPLACE","LOWER","UPPER","CHAR","NCHAR",
        "CONCAT","REPLICATE","SPACE","STR","NEWID","FORMAT","SCHEMA_NAME","OBJECT_NAME","DB_NAME" };

    // Type text of a type written as tokens (nvarchar ( 50 ) -> "nvarchar(50)").
    public static string TypeText(List<Tok> t) => string.Concat(t.Select(x => x.V)).ToLowerInvariant();
    // SQLite declared type that keeps the T-SQL type visible to decltype: nvarchar(50) -> nvarchar_50.
    public static string DeclType(string tt) => tt.Replace("(", "_").Replace(")", "").Replace(",", "_").Replace(" ", "");

    // ---- the rewrite pipeline for one plain statement ----
    public static List<Tok> Rewrite(List<Tok> t, Sess s)
    {
        t = Cleanup(t, s);
        t = Apply(t);
        t = UpdateDelete(t);
        t = Top(t);
        t = Plus(t, s);
        t = Funcs(t);
        return t;
    }

    public static List<Tok> Cleanup(List<Tok> t, Sess s)
    {
        var r = new List<Tok>();
        for (int i = 0; i < t.Count; i++)
        {
            var x = t[i];
            // The COLLATE clause and its collation name are removed, so comparisons use SQLite's
            // collation instead of the named one that SQL Server would apply.
            if (x.Is("COLLATE") && i + 1 < t.Count && t[i + 1].IsName) { i++; continue; }
            if (x.K == K.Id && x.V.StartsWith('#')) { r.Add(new Tok(K.QId, x.V)); continue; }
            // Table hints such as NOLOCK are removed together with their parentheses, so here they
            // change no locking, unlike in SQL Server.
            if (x.Is("WITH") && i + 2 < t.Count && t[i + 1].Is("(") && Hints.Contains(t[i + 2].V)) { i = Match(t, i + 1); continue; }
            if (x.IsName && x.V.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 1 < t.Count && t[i + 1].Is(".")) { i++; continue; }
            if (x.IsName && x.V.Equals("sys", StringComparison.OrdinalIgnoreCase) && i + 2 < t.Count && t[i + 1].Is(".") && t[i + 2].V.Equals("procedures", StringComparison.OrdinalIgnoreCase))
            {
                s.FillSysProcedures(); r.Add(Id("temp")); r.Add(S(".")); r.Add(new Tok(K.QId, "sys_procedures")); i += 2; continue;
            }
            if ((x.Is("OBJECT_ID") || x.Is("COL_LENGTH")) && i + 3 < t.Count && t[i + 1].Is("(") && t[i + 2].K == K.Str)
            {
                int e = Match(t, i + 1); var args = SplitCommas(Sl(t, i + 2, e));
                object v = x.Is("OBJECT_ID") ? s.ObjectId(args[0][0].V) : s.ColLength(args[0][0].V, args.Count > 1 ? args[1][0].V : "");
                r.Add(v == null ? Id("NULL") : new Tok(K.Num, v.ToString())); i = e; continue;
            }
            // A range test against text such as '12/31/2024 23:59:58' (a Date formatted by the client's culture): SQL Server
            // reads it as a datetime (mdy), so it compares in ISO form here.
            if (x.K == K.Str && i > 0 && t[i - 1].V is ">" or "<" or ">=" or "<=" && System.Text.RegularExpressions.Regex.IsMatch(x.V, @"^\d{1,2}/\d{1,2}/\d{4}( |$)")
                && Conv.Date(x.V) is DateTime md) { r.Add(new Tok(K.Str, Conv.Fmt(md))); continue; }
            r.Add(x);
        }
        return r;
    }

    // CROSS/OUTER APPLY (SELECT TOP (1) cols FROM tbl a WHERE .. ORDER BY ..) x  ->  a join on the rowid of the first match.
    public static List<Tok> Apply(List<Tok> t)
    {
        for (int i = 0; i + 2 < t.Count; i++)
        {
            if (!((t[i].Is("CROSS") || t[i].Is("OUTER")) && t[i + 1].Is("APPLY") && t[i + 2].Is("("))) continue;
            int j = Match(t, i + 2); var inner = Sl(t, i + 3, j);
            int k = j + 1; if (k < t.Count && t[k].Is("AS")) k++;
            var alias = t[k]; k++;
            // Only a subquery that begins with SELECT is accepted, and it is joined on the rowid
            // of its first matching row. SQL Server accepts any table expression after APPLY and
            // keeps every row it returns.
            if (!inner[0].Is("SELECT")) throw new SqlErr(102, "APPLY is supported only over SELECT TOP (1)");
            int c = 1;
            if (inner[c].Is("TOP")) c += inner[c + 1].Is("(") ? Match(inner, c + 1) - c + 1 : 2;
            int from = Find(inner, c, inner.Count, "FROM");
            var cols = Sl(inner, c, from);
            int q = from + 1; var tbl = new List<Tok> { inner[q++] };
            while (q + 1 < inner.Count && inner[q].Is(".")) { tbl.Add(inner[q]); tbl.Add(inner[q + 1]); q += 2; }
            if (q < inner.Count && inner[q].Is("AS")) q++;
            Tok ta = q < inner.Count && inner[q].IsName && !inner[q].Is("WHERE") && !inner[q].Is("ORDER") ? inner[q++] : tbl[^1];
            var rest = Sl(inner, q, inner.Count);
            var o = new List<Tok>();
            if (t[i].Is("OUTER")) o.Add(Id("LEFT"));
            o.Add(Id("JOIN")); o.Add(S("(")); o.Add(Id("SELECT")); o.AddRange(cols); o.Add(S(","));
            o.AddRange(new[] { ta, S("."), Id("rowid"), Id("AS"), Id("__rid"), Id("FROM") }); o.AddRange(tbl); o.Add(ta); o.Add(S(")"));
            o.AddRange(new[] { alias, Id("ON"), alias, S("."), Id("__rid"), new Tok(K.Op, "="), S("("), Id("SELECT"), Id("TOP"), new Tok(K.Num, "1") });
            o.AddRange(new[] { ta, S("."), Id("rowid"), Id("FROM") }); o.AddRange(tbl); o.Add(ta); o.AddRange(rest); o.Add(S(")"));
            t = Sl(t, 0, i).Concat(o).Concat(Sl(t, k, t.Count)).ToList();
        }
        return t;
    }

    static readonly string[] JoinWords = { "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER" };

    public static List<Tok> UpdateDelete(List<Tok> t)
    {
        if (t.Count > 1 && t[0].Is("DELETE") && !t[1].Is("FROM") && !t[1].Is("TOP")) { t = t.ToList(); t.Insert(1, Id("FROM")); return t; }
        if (t.Count < 2 || !t[0].Is("UPDATE")) return t;
        int set = Find(t, 1, t.Count, "SET"); if (set < 0) return t;
        var target = Sl(t, 1, set);
        int from = Find(t, set, t.Count, "FROM"), where = Find(t, set, t.Count, "WHERE");
        int setEnd = from >= 0 ? from : where >= 0 ? where : t.Count;
        // SET a.col = ...  ->  SET col = ...
        var sets = new List<Tok>();
        foreach (var part in SplitCommas(Sl(t, set + 1, setEnd)))
        {
            var pp = part; int eq = pp.FindIndex(x => x.Is("="));
            if (eq >= 3 && pp[eq - 2].Is(".")) pp = Sl(pp, eq - 1, pp.Count);
            if (sets.Count > 0) sets.Add(S(",")); sets.AddRange(pp);
        }
        var head = new List<Tok> { Id("UPDATE") }; var extraWhere = new List<Tok>(); var fromPart = new List<Tok>();
        if (from < 0) head.AddRange(target);
        else
        {
            int fend = where >= 0 ? where : t.Count; var f = Sl(t, from + 1, fend);
            // first table source: name [AS] alias
            int q = 1; while (q + 1 < f.Count && f[q].Is(".")) q += 2;
            var name = Sl(f, 0, q); if (q < f.Count && f[q].Is("AS")) q++;
            Tok alias = q < f.Count && f[q].IsName && !JoinWords.Any(w => f[q].Is(w)) ? f[q++] : null;
            bool same = target.Count == 1 && alias != null && target[0].V.Equals(alias.V, StringComparison.OrdinalIgnoreCase)
                || Lex.Emit(target).Equals(Lex.Emit(name), StringComparison.OrdinalIgnoreCase);
            if (!same) { head.AddRange(target); fromPart.Add(Id("FROM")); fromPart.AddRange(f); }
            else
            {
                head.AddRange(name); if (alias != null) { head.Add(Id("AS")); head.Add(alias); }
                var rest = Sl(f, q, f.Count);
                if (rest.Count > 0)
                {
                    int r0 = 0; while (r0 < rest.Count && JoinWords.Any(w => rest[r0].Is(w))) r0++;
                    int on = Find(rest, r0, rest.Count, "ON");
                    int next = on < 0 ? -1 : Find(rest, on + 1, rest.Count, JoinWords);
                    int onEnd = next < 0 ? rest.Count : next;
                    fromPart.Add(Id("FROM"));
                    if (on < 0) fromPart.AddRange(Sl(rest, r0, rest.Count));
                    else
                    {
                        fromPart.AddRange(Sl(rest, r0, on)); fromPart.AddRange(Sl(rest, onEnd, rest.Count));
                        extraWhere.Add(S("(")); extraWhere.AddRange(Sl(rest, on + 1, onEnd)); extraWhere.Add(S(")"));
                    }
                }
            }
        }
        var o = head.Concat(new[] { Id("SET") }).Concat(sets).Concat(fromPart).ToList();
        var w = where >= 0 ? Sl(t, where + 1, t.Count) : new List<Tok>();
        if (extraWhere.Count > 0 || w.Count > 0)
        {
            o.Add(Id("WHERE")); o.AddRange(extraWhere);
            if (extraWhere.Count > 0 && w.Count > 0) o.Add(Id("AND"));
            if (w.Count > 0) { o.Add(S("(")); o.AddRange(w); o.Add(S(")")); }
        }
        return o;
    }

    // SELECT [DISTINCT] TOP (n) ...  ->  SELECT ... LIMIT n ; OFFSET x ROWS FETCH NEXT y ROWS ONLY -> LIMIT y OFFSET x
    public static List<Tok> Top(List<Tok> t)
    {
        for (int i = 0; i < t.Count; i++)
        {
            if (!t[i].Is("SELECT")) continue;
            int k = i + 1; if (k < t.Count && (t[k].Is("DISTINCT") || t[k].Is("ALL"))) k++;
            if (k >= t.Count || !t[k].Is("TOP")) continue;
            List<Tok> n; int after;
            if (t[k + 1].Is("(")) { int e = Match(t, k + 1); n = Sl(t, k + 2, e); after = e + 1; } else { n = new() { t[k + 1] }; after = k + 2; }
            int d = 0, end = t.Count;
            for (int j = after; j < t.Count; j++)
            {
                if (t[j].Is("(")) d++;
                else if (t[j].Is(")")) { if (d == 0) { end = j; break; } d--; }
                else if (d == 0 && (t[j].Is("UNION") || t[j].Is("EXCEPT") || t[j].Is("INTERSECT") || t[j].Is(";"))) { end = j; break; }
            }
            var o = Sl(t, 0, k); o.AddRange(Sl(t, after, end)); o.Add(Id("LIMIT")); o.AddRange(n); o.AddRange(Sl(t, end, t.Count));
            t = o; i = -1;
        }
        int off = t.FindIndex(x => x.Is("OFFSET"));
        if (off >= 0)
        {
            int rows = off + 1; while (rows < t.Count && !t[rows].Is("ROWS") && !t[rows].Is("ROW")) rows++;
            var x = Sl(t, off + 1, rows); var y = new List<Tok> { new Tok(K.Num, "-1") }; int end = rows + 1;
            if (end < t.Count && t[end].Is("FETCH"))
            {
                int r2 = end + 2; while (r2 < t.Count && !t[r2].Is("ROWS") && !t[r2].Is("ROW")) r2++;
                y = Sl(t, end + 2, r2); end = r2 + 2;
            }
            var o = Sl(t, 0, off); o.Add(Id("LIMIT")); o.AddRange(y); o.Add(Id("OFFSET")); o.AddRange(x); o.AddRange(Sl(t, end, t.Count));
            t = o;
        }
        return t;
    }

    // '+' between text operands becomes '||'.
    public static List<Tok> Plus(List<Tok> t, Sess s)
    {
        // A '+' becomes '||' only when a neighbouring token is a literal, a variable of text type
        // or a known text call, so two text columns joined by '+' stay numeric addition here. SQL
        // Server chooses between concatenation and addition from the operands' data types.
        for (int i = 1; i + 1 < t.Count; i++)
            if (t[i].K == K.Op && t[i].V == "+" && (TextLeft(t, i - 1, s) || TextRight(t, i + 1, s))) t[i] = new Tok(K.Op, "||");
        return t;
    }
    static bool TextLeft(List<Tok> t, int e, Sess s)
    {
        var x = t[e];
        if (x.K == K.Str) return true;
        if (x.K == K.Var) return IsTextType(s.VarType(x.V));
        if (x.Is(")")) { int o = MatchBack(t, e); return o > 0 && TextCall(t, o - 1, s); }
        return false;
    }
    static bool TextRight(List<Tok> t, int b, Sess s)
    {
        var x = t[b];
        if (x.K == K.Str) return true;
        if (x.K == K.Var) return IsTextType(s.VarType(x.V));
        return x.K == K.Id && b + 1 < t.Count && t[b + 1].Is("(") && TextCall(t, b, s);
    }
    static bool TextCall(List<Tok> t, int f, Sess s)
    {
        var fn = t[f]; if (fn.K != K.Id) return false;
        int e = Match(t, f + 1);
        if (fn.Is("CAST")) { int a = Find(t, f + 2, e, "AS"); return a > 0 && IsTextType(t[a + 1].V); }
        if (fn.Is("CONVERT")) return IsTextType(t[f + 2].V);
        if (fn.Is("ISNULL") || fn.Is("COALESCE"))
            return SplitCommas(Sl(t, f + 2, e)).Any(a => a.Count == 1 && (a[0].K == K.Str || (a[0].K == K.Var && IsTextType(s.VarType(a[0].V)))));
        return TextFuncs.Contains(fn.V);
    }

    // Function mapping: CAST/CONVERT, ISNULL, LEFT/RIGHT, DATEADD-style date parts, SUBSTRING.
    public static List<Tok> Funcs(List<Tok> t)
    {
        var o = new List<Tok>();
        for (int i = 0; i < t.Count; i++)
        {
            var x = t[i];
            bool call = x.K == K.Id && i + 1 < t.Count && t[i + 1].Is("(");
            if (call && (x.Is("CAST") || x.Is("CONVERT") || x.Is("TRY_CAST") || x.Is("TRY_CONVERT")))
            {
                bool tryIt = x.V.StartsWith("TRY_", StringComparison.OrdinalIgnoreCase); if (tryIt) x = Id(x.V[4..]);
                int e = Match(t, i + 1); List<Tok> expr, type, style = null;
                if (x.Is("CAST")) { int a = Find(t, i + 2, e, "AS"); expr = Sl(t, i + 2, a); type = Sl(t, a + 1, e); }
                else { var args = SplitCommas(Sl(t, i + 2, e)); type = args[0]; expr = args[1]; style = args.Count > 2 ? args[2] : null; }
                o.Add(Id(tryIt ? "tsql_try_convert" : "tsql_convert")); o.Add(S("(")); o.Add(new Tok(K.Str, TypeText(type))); o.Add(S(",")); o.AddRange(Funcs(expr));
                if (style != null) { o.Add(S(",")); o.AddRange(Funcs(style)); }
                o.Add(S(")")); i = e; continue;
            }
            if (call && (x.Is("DATEADD") || x.Is("DATEDIFF") || x.Is("DATEPART")) && t[i + 2].IsName)
            {
                o.Add(Id(x.V.ToLowerInvariant())); o.Add(S("(")); o.Add(new Tok(K.Str, t[i + 2].V.ToLowerInvariant())); i += 2; continue;
            }
            if (call && x.Is("ISNULL")) { o.Add(Id("ifnull")); continue; }
            if (call && (x.Is("LEFT") || x.Is("RIGHT"))) { o.Add(Id("tsql_" + x.V.ToLowerInvariant())); continue; }
            if (call && x.Is("SUBSTRING")) { o.Add(Id("substr")); continue; }
            if (x.Is("CURRENT_TIMESTAMP")) { o.Add(Id("getdate")); o.Add(S("(")); o.Add(S(")")); continue; }
            if (call && x.Is("COUNT_BIG")) { o.Add(Id("count")); continue; }
            o.Add(x);
        }
        return o;
    }
}
