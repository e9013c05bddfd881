// Stand-in for SQL Server, used only for running and testing gecko here.
// T-SQL tokens, statement splitting and the expression rewrites that SQLite needs.
using System.Globalization;
using System.Text;

namespace SqlServerStandIn;

enum K { Id, QId, Str, Num, Par, Op }

sealed class T
{
    public K K; public string V;
    public T(K k, string v) { K = k; V = v; }
    public bool Is(string kw) => K == K.Id && string.Equals(V, kw, StringComparison.OrdinalIgnoreCase);
    public bool IsOp(string o) => K == K.Op && V == o;
    public bool IsName => K == K.Id || K == K.QId;
    public override string ToString() => Lex.Render(this);
}

static class Lex
{
    public static List<T> Tokenize(string s)
    {
        var r = new List<T>(); int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\'') { i++; c = '\''; }
            if (c == '\'' || c == '[')
            {
                char close = c == '[' ? ']' : c; var sb = new StringBuilder(); i++;
                while (i < n)
                {
                    if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; } else { i++; break; } }
                    else sb.Append(s[i++]);
                }
                r.Add(new T(c == '\'' ? K.Str : K.QId, sb.ToString())); continue;
            }
            if (c == '@')
            {
                int j = i + 1;
                while (j < n && (char.IsLetterOrDigit(s[j]) || s[j] == '_')) j++;
                r.Add(new T(K.Par, s[i..j])); i = j; continue;
            }
            // A number is read as digits and dots only, so 1e5 or a 0x binary literal splits into
            // a number token and a name token, whereas SQL Server reads each as one literal.
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                int j = i; while (j < n && (char.IsDigit(s[j]) || s[j] == '.')) j++;
                r.Add(new T(K.Num, s[i..j])); i = j; continue;
            }
            if (char.IsLetter(c) || c == '_')
            {
                int j = i; while (j < n && (char.IsLetterOrDigit(s[j]) || s[j] == '_')) j++;
                r.Add(new T(K.Id, s[i..j])); i = j; continue;
            }
            string two = i + 1 < n ? s.Substring(i, 2) : "";
            if (two is "<>" or "<=" or ">=") { r.Add(new T(K.Op, two)); i += 2; continue; }
            // A double quote becomes a one-character operator token, so "name" is not read as a
            // quoted identifier, unlike SQL Server with QUOTED_IDENTIFIER on.
            r.Add(new T(K.Op, c.ToString())); i++;
        }
        return r;
    }

    public static string Render(T t) => t.K switch
    {
        K.Str => "'" + t.V.Replace("'", "''") + "'",
        K.QId => "\"" + t.V.Replace("\"", "\"\"") + "\"",
        _ => t.V
    };

    public static string Emit(IList<T> ts)
    {
        var sb = new StringBuilder(); T prev = null;
        foreach (var t in ts)
        {
            bool tight = prev == null || t.IsOp(".") || prev.IsOp(".") || t.IsOp(",") || t.IsOp(")") || prev.IsOp("(") || (t.IsOp("(") && prev.K == K.Id && !IsKeyword(prev.V));
            if (!tight) sb.Append(' ');
            sb.Append(Render(t)); prev = t;
        }
        return sb.ToString();
    }

    static readonly HashSet<string> Kw = new(StringComparer.OrdinalIgnoreCase) {
        "SELECT","FROM","WHERE","AND","OR","NOT","IN","ON","AS","JOIN","INNER","LEFT","ORDER","GROUP","BY","SET","VALUES","INTO","INSERT",
        "UPDATE","DELETE","LIMIT","IS","NULL","LIKE","EXISTS","CASE","WHEN","THEN","ELSE","END","DISTINCT","ASC","DESC","WITH","TABLE","VIEW",
        "INDEX","CREATE","DROP","ALTER","ADD","COLUMN","PRIMARY","KEY","DEFAULT","CONSTRAINT","TOP" };
    public static bool IsKeyword(string w) => Kw.Contains(w);

    // index of the token closing the paren opened at i
    public static int Close(IList<T> ts, int i)
    {
        int d = 0;
        for (int k = i; k < ts.Count; k++)
        {
            if (ts[k].IsOp("(")) d++;
            else if (ts[k].IsOp(")") && --d == 0) return k;
        }
        return ts.Count - 1;
    }

    public static int Open(IList<T> ts, int i)
    {
        int d = 0;
        for (int k = i; k >= 0; k--)
        {
            if (ts[k].IsOp(")")) d++;
            else if (ts[k].IsOp("(") && --d == 0) return k;
        }
        return 0;
    }

    // split tokens [from,to) at top-level commas
    public static List<List<T>> SplitCommas(IList<T> ts, int from, int to)
    {
        var r = new List<List<T>>(); var cur = new List<T>(); int d = 0;
        for (int k = from; k < to; k++)
        {
            var t = ts[k];
            if (t.IsOp("(")) d++; else if (t.IsOp(")")) d--;
            if (d == 0 && t.IsOp(",")) { r.Add(cur); cur = new List<T>(); continue; }
            cur.Add(t);
        }
        if (cur.Count > 0 || r.Count > 0) r.Add(cur);
        return r;
    }

    static readonly HashSet<string> ObjKinds = new(StringComparer.OrdinalIgnoreCase) { "TABLE", "INDEX" };

    // split a batch into statements
    public static List<List<T>> Split(List<T> ts)
    {
        var res = new List<List<T>>(); var cur = new List<T>(); int depth = 0;
        void Flush() { if (cur.Count > 0) res.Add(cur); cur = new List<T>(); }
        for (int i = 0; i < ts.Count; i++)
        {
            var t = ts[i]; var next = i + 1 < ts.Count ? ts[i + 1] : null;
            if (depth == 0 && cur.Count > 0 && StartsNew(cur, t, next)) Flush();
            if (t.IsOp("(")) depth++; else if (t.IsOp(")")) depth = Math.Max(0, depth - 1);
            cur.Add(t);
        }
        Flush();
        return res;
    }

    static bool StartsNew(List<T> cur, T t, T next)
    {
        if (t.K != K.Id) return false;
        string first = cur[0].K == K.Id ? cur[0].V.ToUpperInvariant() : "";
        switch (t.V.ToUpperInvariant())
        {
            case "INSERT": case "CREATE": return true;
            case "ALTER": case "DROP": return first != "ALTER" && next != null && ObjKinds.Contains(next.V);
        }
        return false;
    }
}

// per-statement schema knowledge for the rewrites
interface ISchema
{
    Dictionary<string, string> Columns(string schema, string table); // column -> declared type, or null if no such table
}

sealed class Xlator
{
    readonly ISchema sc; readonly IDictionary<string, object> pars;
    readonly Dictionary<string, (string s, string t)> alias = new(StringComparer.OrdinalIgnoreCase);
    readonly List<(string s, string t)> tables = new();
    public Xlator(ISchema sc, IDictionary<string, object> pars) { this.sc = sc; this.pars = pars; }

    static readonly Dictionary<string, string> Fn = new(StringComparer.OrdinalIgnoreCase) { ["RIGHT"] = "tsql_right" };
    static readonly HashSet<string> SysViews = new(StringComparer.OrdinalIgnoreCase) { "objects", "columns", "types", "indexes" };
    static readonly HashSet<string> NotAlias = new(StringComparer.OrdinalIgnoreCase) {
        "WHERE","ON","INNER","LEFT","JOIN","ORDER","GROUP","SET","VALUES","LIMIT","AND","OR","WITH","SELECT","INTO","FROM","AS","NOT","IS","IN","LIKE" };

    // names in front of '.': dbo (dropped), sys
    public static List<T> Names(List<T> ts)
    {
        var r = new List<T>(ts.Count);
        for (int i = 0; i < ts.Count; i++)
        {
            var t = ts[i];
            bool dotNext = i + 1 < ts.Count && ts[i + 1].IsOp(".");
            if (t.IsName && dotNext && i + 2 < ts.Count)
            {
                var n2 = ts[i + 2];
                if (t.V.Equals("dbo", StringComparison.OrdinalIgnoreCase) && n2.IsName) { i++; continue; }
                if (t.V.Equals("sys", StringComparison.OrdinalIgnoreCase) && n2.IsName && SysViews.Contains(n2.V)) { r.Add(new T(K.Id, "sys_" + n2.V.ToLowerInvariant())); i += 2; continue; }
            }
            r.Add(t);
        }
        return r;
    }

    public List<T> Expr(List<T> src)
    {
        var ts = Names(src);
        ts = Odbc(ts);
        ts = Funcs(ts);
        ts = Top(ts);
        CollectTables(ts);
        for (int pass = 0; pass < 3 && Plus(ts); pass++) { }
        Dates(ts);
        return ts;
    }

    // { d '…' }
    static List<T> Odbc(List<T> ts)
    {
        var r = new List<T>();
        for (int i = 0; i < ts.Count; i++)
        {
            // Only the {d '…'} escape is rewritten; {ts …}, {t …} and {fn …} escapes, which SQL
            // Server accepts, pass through unchanged as brace tokens.
            if (ts[i].IsOp("{") && i + 3 < ts.Count && ts[i + 1].Is("d") && ts[i + 2].K == K.Str && ts[i + 3].IsOp("}"))
            {
                string v = ts[i + 2].V;
                if (Conv.TryDate(v, out var dt)) v = Conv.Canon(dt);
                r.Add(new T(K.Str, v)); i += 3; continue;
            }
            r.Add(ts[i]);
        }
        return r;
    }

    static List<T> Funcs(List<T> ts)
    {
        var r = new List<T>();
        for (int i = 0; i < ts.Count; i++)
        {
            var t = ts[i]; bool call = i + 1 < ts.Count && ts[i + 1].IsOp("(") && t.K == K.Id && !(i > 0 && ts[i - 1].IsOp("."));
            if (!call) { r.Add(t); continue; }
            int close = Lex.Close(ts, i + 1);
            var inner = ts.GetRange(i + 2, close - i - 2);
            string u = t.V.ToUpperInvariant();
            if (u == "CAST")
            {
                int asAt = -1, d = 0;
                for (int k = 0; k < inner.Count; k++) { if (inner[k].IsOp("(")) d++; else if (inner[k].IsOp(")")) d--; else if (d == 0 && inner[k].Is("AS")) asAt = k; }
                if (asAt > 0)
                {
                    r.Add(new T(K.Id, "tsql_cast")); r.Add(new T(K.Op, "("));
                    r.AddRange(Funcs(inner.GetRange(0, asAt))); r.Add(new T(K.Op, ","));
                    r.Add(new T(K.Str, TypeText(inner, asAt + 1, inner.Count))); r.Add(new T(K.Op, ")"));
                    i = close; continue;
                }
            }
            if (u == "OBJECT_ID")
            {
                // Only the first argument is used, so an object type given as a second argument is
                // ignored, whereas SQL Server returns NULL when the object is of another type.
                var args = Lex.SplitCommas(inner, 0, inner.Count);
                r.AddRange(Lex.Tokenize("(SELECT object_id FROM sys_objects WHERE name = tsql_objname(")); r.AddRange(Funcs(args[0])); r.Add(new T(K.Op, ")")); r.Add(new T(K.Op, ")"));
                i = close; continue;
            }
            r.Add(Fn.TryGetValue(t.V, out var fn) ? new T(K.Id, fn) : t);
            r.Add(ts[i + 1]); r.AddRange(Funcs(inner)); r.Add(ts[close]);
            i = close;
        }
        return r;
    }

    // type tokens -> declared type text, e.g. VarChar ( max ) -> varchar(-1)
    public static string TypeText(IList<T> ts, int from, int to)
    {
        var sb = new StringBuilder();
        for (int k = from; k < to; k++)
        {
            var t = ts[k];
            if (t.Is("max")) sb.Append("-1");
            else if (t.IsOp("(") || t.IsOp(")") || t.IsOp(",")) sb.Append(t.V);
            else { if (sb.Length > 0 && !sb.ToString().EndsWith("(") && !sb.ToString().EndsWith(",")) sb.Append(' '); sb.Append(t.V); }
        }
        return sb.ToString().Replace(" (", "(");
    }

    static List<T> Top(List<T> ts)
    {
        for (int i = ts.Count - 1; i >= 0; i--)
        {
            if (!ts[i].Is("SELECT")) continue;
            int j = i + 1;
            if (j >= ts.Count || !ts[j].Is("TOP")) continue;
            List<T> lim; int endTop;
            // TOP n PERCENT and TOP n WITH TIES are not handled: only the count moves into LIMIT
            // and the following words stay in place, whereas SQL Server returns a percentage of
            // rows or the tied rows.
            if (j + 1 < ts.Count && ts[j + 1].IsOp("(")) { int c = Lex.Close(ts, j + 1); lim = ts.GetRange(j + 1, c - j); endTop = c + 1; }
            else { lim = new List<T> { ts[j + 1] }; endTop = j + 2; }
            ts.RemoveRange(j, endTop - j);
            int end = ts.Count, d = 0;
            for (int k = i + 1; k < ts.Count; k++)
            {
                if (ts[k].IsOp("(")) d++;
                else if (ts[k].IsOp(")")) { if (d == 0) { end = k; break; } d--; }
            }
            ts.Insert(end, new T(K.Id, "LIMIT")); ts.InsertRange(end + 1, lim);
        }
        return ts;
    }

    void CollectTables(List<T> ts)
    {
        for (int i = 0; i < ts.Count; i++)
        {
            var t = ts[i];
            if (!t.IsName || (i + 1 < ts.Count && (ts[i + 1].IsOp("(") || ts[i + 1].IsOp(".")))) continue;
            string schema = null;
            if (i >= 2 && ts[i - 1].IsOp(".")) { if (!ts[i - 2].IsName || (i >= 3 && ts[i - 3].IsOp("."))) continue; schema = ts[i - 2].V; }
            if (sc.Columns(schema, t.V) == null) continue;
            var key = (schema, t.V);
            if (!tables.Contains(key)) tables.Add(key);
            alias[t.V] = key;
            int a = i + 1;
            if (a < ts.Count && ts[a].Is("AS")) a++;
            if (a < ts.Count && ts[a].IsName && !(ts[a].K == K.Id && NotAlias.Contains(ts[a].V)) && (a + 1 >= ts.Count || !ts[a + 1].IsOp(".")))
                alias[ts[a].V] = key;
        }
    }

    // declared type of a column reference ending at index i (c or q.c)
    public string ColType(List<T> ts, int i)
    {
        if (i < 0 || i >= ts.Count || !ts[i].IsName) return null;
        if (i + 1 < ts.Count && ts[i + 1].IsOp("(")) return null;
        string c = ts[i].V;
        if (i >= 2 && ts[i - 1].IsOp(".") && ts[i - 2].IsName)
        {
            var cols = alias.TryGetValue(ts[i - 2].V, out var tb) ? sc.Columns(tb.s, tb.t) : null;
            return cols != null && cols.TryGetValue(c, out var d1) ? d1 ?? "" : null;
        }
        if (ts[i].K == K.Id && Lex.IsKeyword(c)) return null;
        foreach (var tb in tables) { var cols = sc.Columns(tb.s, tb.t); if (cols != null && cols.TryGetValue(c, out var d2)) return d2 ?? ""; }
        return null;
    }

    static readonly HashSet<string> StrFn = new(StringComparer.OrdinalIgnoreCase) { "tsql_right", "replace" };
    static readonly HashSet<string> NumFn = new(StringComparer.OrdinalIgnoreCase) { "count", "sum" };

    // 'S' string, 'N' number, 'U' unknown
    char DeclClass(string d) => d == null ? 'U' : Types.IsText(d) ? 'S' : Types.IsNumber(d) ? 'N' : 'U';

    char GroupClass(List<T> ts, int open, int close)
    {
        string fn = open > 0 && ts[open - 1].K == K.Id ? ts[open - 1].V : null;
        if (fn != null && StrFn.Contains(fn)) return 'S';
        if (fn != null && NumFn.Contains(fn)) return 'N';
        if (fn != null && fn.Equals("tsql_cast", StringComparison.OrdinalIgnoreCase))
            return ts[close - 1].K == K.Str ? DeclClass(ts[close - 1].V) : 'U';
        if (fn != null && !Lex.IsKeyword(fn)) return 'U';
        for (int k = open + 1; k < close; k++) if (ts[k].IsOp("||")) return 'S';
        if (close - open == 2) return RightClass(ts, open + 1);
        return 'U';
    }

    char ParClass(string name) => pars != null && pars.TryGetValue(name, out var v) ? (v is string ? 'S' : v is null ? 'U' : v is byte[] ? 'U' : 'N') : 'U';

    char LeftClass(List<T> ts, int i)
    {
        var t = ts[i];
        switch (t.K)
        {
            case K.Str: return 'S';
            case K.Num: return 'N';
            case K.Par: return ParClass(t.V);
            case K.Op when t.IsOp(")"): return GroupClass(ts, Lex.Open(ts, i), i);
            case K.Id: case K.QId: return DeclClass(ColType(ts, i));
        }
        return 'U';
    }

    char RightClass(List<T> ts, int i)
    {
        if (i >= ts.Count) return 'U';
        var t = ts[i];
        switch (t.K)
        {
            case K.Str: return 'S';
            case K.Num: return 'N';
            case K.Par: return ParClass(t.V);
            case K.Op when t.IsOp("-") && i + 1 < ts.Count && ts[i + 1].K == K.Num: return 'N';
            case K.Op when t.IsOp("("): return GroupClass(ts, i, Lex.Close(ts, i));
            case K.Id: case K.QId:
                if (i + 1 < ts.Count && ts[i + 1].IsOp("(")) return GroupClass(ts, i + 1, Lex.Close(ts, i + 1));
                if (i + 2 < ts.Count && ts[i + 1].IsOp(".") && ts[i + 2].IsName) return DeclClass(ColType(ts, i + 2));
                return DeclClass(ColType(ts, i));
        }
        return 'U';
    }

    bool Plus(List<T> ts)
    {
        bool changed = false;
        for (int i = 1; i < ts.Count - 1; i++)
        {
            if (!ts[i].IsOp("+")) continue;
            var p = ts[i - 1];
            bool binary = p.K is K.Id or K.QId or K.Str or K.Num or K.Par || p.IsOp(")");
            if (!binary || (p.K == K.Id && Lex.IsKeyword(p.V) && !p.Is("END"))) continue;
            char l = LeftClass(ts, i - 1), r = RightClass(ts, i + 1);
            if ((l == 'S' && r != 'N') || (r == 'S' && l != 'N')) { ts[i] = new T(K.Op, "||"); changed = true; }
        }
        return changed;
    }

    static readonly HashSet<string> Cmp = new() { "=", "<>", "<", ">", "<=", ">=" };

    // date literals compared with a datetime column get the stored form
    void Dates(List<T> ts)
    {
        for (int i = 0; i < ts.Count; i++)
        {
            if (!ts[i].IsName) continue;
            var d = ColType(ts, i);
            if (d == null || !Types.IsDate(d)) continue;
            int k = i + 2;
            if (k < ts.Count && ts[k - 1].K == K.Op && Cmp.Contains(ts[k - 1].V) && ts[k].K == K.Str && Conv.TryDate(ts[k].V, out var dt)) ts[k] = new T(K.Str, Conv.Canon(dt));
        }
    }
}
