// Stand-in for SQL Server, used only for running and testing gecko here.
// One SQLite database per Initial Catalog; runs T-SQL statements after translating them.
using System.Globalization;
using System.Text;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn;

sealed class Res
{
    public Col[] Cols; public List<object[]> Rows; public ushort Cmd; public long Count = -1;
    public int ErrNo; public string ErrMsg;
    public string[] Decls; public bool[] Origins;
}

sealed class TsqlError : Exception { public int No; public TsqlError(int no, string m) : base(m) { No = no; } }

sealed class ColDef { public string Name, Decl, Default; public bool NotNull, Pk; }

sealed class Db : ISchema, IDisposable
{
    public static string Folder;
    public string Catalog { get; }
    SqliteConnection conn; sqlite3 H;
    readonly Dictionary<string, Dictionary<string, string>> colCache = new(StringComparer.OrdinalIgnoreCase);
    long cacheVer = -1;
    const ushort SELECT = 0xC1, INSERT = 0xC3, DELETE = 0xC4, UPDATE = 0xC5;

    static string FileName(string s) => new string(s.Select(c => char.IsLetterOrDigit(c) || c is '_' or '-' ? c : '_').ToArray());
    static string PathOf(string catalog, string schema) => System.IO.Path.Combine(Folder, FileName(catalog) + (schema == null ? "" : "#" + FileName(schema)) + ".db");
    static string Q(string n) => "\"" + n.Replace("\"", "\"\"") + "\"";

    public Db(string catalog)
    {
        Catalog = string.IsNullOrEmpty(catalog) ? "master" : catalog;
        conn = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = PathOf(Catalog, null), Pooling = false, DefaultTimeout = 60 }.ToString());
        conn.Open(); H = conn.Handle;
        raw.sqlite3_db_config(H, 1013, 0, out int _); raw.sqlite3_db_config(H, 1014, 0, out int _); // no "x" as string literal
        Funcs.Register(conn);
        Exec("PRAGMA busy_timeout=30000");
        try { Exec("PRAGMA journal_mode=WAL"); } catch (TsqlError) { }
        SysViews();
        string prefix = FileName(Catalog) + "#";
        foreach (var f in Directory.GetFiles(Folder, prefix + "*.db"))
        {
            string schema = System.IO.Path.GetFileNameWithoutExtension(f)[prefix.Length..];
            try { Exec($"ATTACH DATABASE '{f.Replace("'", "''")}' AS {Q(schema)}"); } catch (TsqlError) { }
        }
    }

    public void Dispose() { try { conn?.Dispose(); } catch { } }

    void SysViews()
    {
        // sys_objects lists only the tables and views of the main file, as type U or V with the
        // SQLite rowid as object_id, whereas SQL Server's sys.objects also lists keys, constraints
        // and other kinds of object.
        Exec("CREATE TEMP VIEW sys_objects AS SELECT rowid AS object_id, name COLLATE SQLCI AS name, (CASE type WHEN 'table' THEN 'U' ELSE 'V' END) COLLATE SQLCI AS type " +
             "FROM main.sqlite_master WHERE type IN ('table','view') AND substr(name,1,7) <> 'sqlite_'");
        Exec("CREATE TEMP VIEW sys_columns AS SELECT m.rowid AS object_id, p.name COLLATE SQLCI AS name, tsql_typeid(p.type) AS system_type_id " +
             "FROM main.sqlite_master m JOIN pragma_table_info(m.name, 'main') p WHERE m.type IN ('table','view') AND substr(m.name,1,7) <> 'sqlite_'");
        Exec("CREATE TEMP TABLE sys_types (system_type_id int, name nvarchar(128) COLLATE SQLCI)");
        foreach (var t in Types.SysTypes) Exec($"INSERT INTO sys_types VALUES ({t.id}, '{t.name}')");
        // sys_indexes holds rows only for SQLite indexes, with their rowid as index_id, whereas
        // SQL Server's sys.indexes also has a row for each table itself, with index_id 0 for a
        // heap.
        Exec("CREATE TEMP VIEW sys_indexes AS SELECT t.rowid AS object_id, i.name COLLATE SQLCI AS name, " +
             "i.rowid AS index_id FROM main.sqlite_master i JOIN main.sqlite_master t ON t.type = 'table' AND t.name = i.tbl_name WHERE i.type = 'index'");
    }

    // ---------- schema knowledge ----------
    public Dictionary<string, string> Columns(string schema, string table)
    {
        string key = (schema ?? "") + "." + table;
        if (colCache.TryGetValue(key, out var d)) return d;
        d = null;
        try
        {
            var r = Query($"PRAGMA {(schema == null ? "" : Q(schema) + ".")}table_info({Q(table)})", null);
            if (r.Rows.Count > 0)
            {
                d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (var row in r.Rows) d.TryAdd((string)row[1], row[2] as string ?? "");
            }
        }
        catch (TsqlError) { }
        colCache[key] = d;
        return d;
    }

    void CheckCache()
    {
        long v = (long)Query("PRAGMA schema_version", null).Rows[0][0];
        if (v != cacheVer) { colCache.Clear(); cacheVer = v; }
    }

    List<ColDef> ReadDefs(string schema, string table)
    {
        string s = schema == null ? "" : Q(schema) + ".";
        var r = Query($"PRAGMA {s}table_info({Q(table)})", null);
        if (r.Rows.Count == 0) throw new TsqlError(4902, $"Cannot find the object \"{table}\" because it does not exist or you do not have permissions.");
        return r.Rows.Select(x => new ColDef { Name = (string)x[1], Decl = x[2] as string ?? "", NotNull = (long)x[3] != 0, Default = x[4] as string, Pk = (long)x[5] > 0 }).ToList();
    }

    static string Render(ColDef c)
    {
        var sb = new StringBuilder(Q(c.Name)).Append(' ').Append(c.Decl);
        if (Types.IsText(c.Decl)) sb.Append(" COLLATE SQLCI");
        if (c.Pk) sb.Append(" PRIMARY KEY");
        if (c.NotNull) sb.Append(" NOT NULL");
        if (c.Default != null) sb.Append(" DEFAULT (").Append(c.Default).Append(')');
        int n = Types.CheckLen(c.Decl);
        if (n > 0) sb.Append($" CONSTRAINT {Q("len_" + c.Name)} CHECK (length(rtrim({Q(c.Name)}, ' ')) <= {n})");
        return sb.ToString();
    }

    // ---------- low level ----------
    public void Exec(string sql) => Query(sql, null);

    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    static object Bindable(object v) => v switch
    {
        bool b => b ? 1L : 0L,
        DateTime d => Conv.Canon(d),
        decimal m => (double)m,
        _ => v
    };

    public Res Query(string sql, IDictionary<string, object> ps, ushort cmd = 0)
    {
        int rc = raw.sqlite3_prepare_v2(H, sql, out sqlite3_stmt st, out string tail);
        if (rc != raw.SQLITE_OK) throw Map(raw.sqlite3_errmsg(H).utf8_to_string(), sql);
        if (st == null || st.IsInvalid) return new Res { Cmd = cmd };
        try
        {
            int np = raw.sqlite3_bind_parameter_count(st);
            for (int i = 1; i <= np; i++)
            {
                string name = raw.sqlite3_bind_parameter_name(st, i).utf8_to_string();
                object v = null;
                if (name != null && ps != null && !ps.TryGetValue(name, out v)) throw new TsqlError(137, $"Must declare the scalar variable \"{name}\".");
                switch (Bindable(v))
                {
                    case null: raw.sqlite3_bind_null(st, i); break;
                    case long l: raw.sqlite3_bind_int64(st, i, l); break;
                    case double d: raw.sqlite3_bind_double(st, i, d); break;
                    case byte[] b: raw.sqlite3_bind_blob(st, i, b); break;
                    case var o: raw.sqlite3_bind_text(st, i, Convert.ToString(o, Inv)); break;
                }
            }
            int nc = raw.sqlite3_column_count(st);
            var res = new Res { Cmd = cmd };
            if (nc > 0)
            {
                res.Rows = new List<object[]>();
                res.Cols = new Col[nc];
                for (int i = 0; i < nc; i++)
                    res.Cols[i] = new Col { Name = raw.sqlite3_column_name(st, i).utf8_to_string(), T = (TT)(-1) };
                res.Decls = Enumerable.Range(0, nc).Select(i => raw.sqlite3_column_decltype(st, i).utf8_to_string()).ToArray();
                res.Origins = Enumerable.Range(0, nc).Select(i => raw.sqlite3_column_origin_name(st, i).utf8_to_string() != null).ToArray();
            }
            while (true)
            {
                rc = raw.sqlite3_step(st);
                if (rc == raw.SQLITE_DONE) break;
                if (rc != raw.SQLITE_ROW) throw Map(raw.sqlite3_errmsg(H).utf8_to_string(), sql);
                var row = new object[nc];
                for (int i = 0; i < nc; i++)
                    row[i] = raw.sqlite3_column_type(st, i) switch
                    {
                        raw.SQLITE_INTEGER => raw.sqlite3_column_int64(st, i),
                        raw.SQLITE_FLOAT => raw.sqlite3_column_double(st, i),
                        raw.SQLITE_TEXT => raw.sqlite3_column_text(st, i).utf8_to_string(),
                        raw.SQLITE_BLOB => raw.sqlite3_column_blob(st, i).ToArray(),
                        _ => null
                    };
                res.Rows.Add(row);
            }
            if (nc == 0 && cmd is INSERT or UPDATE or DELETE) res.Count = raw.sqlite3_changes(H);
            return res;
        }
        finally { raw.sqlite3_finalize(st); }
    }

    static TsqlError Map(string m, string sql)
    {
        string After(string p) => m[p.Length..].Trim();
        string Last(string s) { s = s.Split(" - ")[0].Trim('"'); return s.Contains('.') ? s[(s.LastIndexOf('.') + 1)..] : s; }
        if (m.StartsWith("no such table: ")) return new TsqlError(208, $"Invalid object name '{After("no such table: ").Replace("main.", "")}'.");
        if (m.StartsWith("no such column: ")) return new TsqlError(207, $"Invalid column name '{Last(After("no such column: "))}'.");
        if (m.StartsWith("table ") && m.EndsWith(" already exists")) return new TsqlError(2714, $"There is already an object named '{m[6..^15].Trim('"')}' in the database.");
        if (m.StartsWith("view ") && m.EndsWith(" already exists")) return new TsqlError(2714, $"There is already an object named '{m[5..^15].Trim('"')}' in the database.");
        if (m.StartsWith("index ") && m.EndsWith(" already exists")) return new TsqlError(1913, $"The operation failed because an index or statistics with name '{m[6..^15]}' already exists.");
        if (m.StartsWith("duplicate column name: ")) return new TsqlError(2705, $"Column names in each table must be unique. Column name '{After("duplicate column name: ")}' is specified more than once.");
        // Error numbers follow SQL Server, but several of these messages embed SQLite's own text,
        // so their wording differs from SQL Server's.
        if (m.StartsWith("UNIQUE constraint failed") || m.StartsWith("PRIMARY KEY")) return new TsqlError(2627, $"Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key ({m}).");
        if (m.StartsWith("NOT NULL constraint failed: ")) { var c = After("NOT NULL constraint failed: "); return new TsqlError(515, $"Cannot insert the value NULL into column '{Last(c)}', table '{c.Split('.')[0]}'; column does not allow nulls."); }
        if (m.StartsWith("CHECK constraint failed: len_")) return new TsqlError(8152, $"String or binary data would be truncated (column '{After("CHECK constraint failed: len_")}').");
        if (m.StartsWith("no such index: ")) return new TsqlError(3701, $"Cannot drop the index '{After("no such index: ")}', because it does not exist or you do not have permission.");
        if (m.StartsWith("no such view: ")) return new TsqlError(3701, $"Cannot drop the view '{After("no such view: ")}', because it does not exist or you do not have permission.");
        if (m.Contains("syntax error")) return new TsqlError(102, $"Incorrect syntax ({m}) in: {sql}");
        // Any SQLite error not matched above gets number 50000, which SQL Server uses for
        // user-raised messages rather than for engine errors.
        return new TsqlError(50000, m + " in: " + sql);
    }

    // ---------- batch ----------
    public List<Res> Batch(string text, Dictionary<string, object> ps)
    {
        var outp = new List<Res>();
        ps ??= new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        try
        {
            CheckCache();
            var stmts = Lex.Split(Lex.Tokenize(text));
            int i = 0;
            while (i < stmts.Count) i = Unit(stmts, i, false, ps, outp);
        }
        catch (TsqlError e) { outp.Add(new Res { ErrNo = e.No, ErrMsg = e.Message }); }
        catch (Exception e) { outp.Add(new Res { ErrNo = 50000, ErrMsg = e.Message }); }
        return outp;
    }

    int Unit(List<List<T>> st, int i, bool skip, Dictionary<string, object> ps, List<Res> outp)
    {
        var s = st[i];
        // IF governs only the one following statement, and this code has no case for ELSE, which
        // SQL Server accepts.
        if (s[0].Is("IF"))
        {
            bool c = !skip && Cond(s.GetRange(1, s.Count - 1), ps);
            return i + 1 < st.Count ? Unit(st, i + 1, skip || !c, ps, outp) : i + 1;
        }
        if (!skip) outp.Add(Stmt(s, ps));
        return i + 1;
    }

    bool Cond(List<T> c, Dictionary<string, object> ps)
    {
        var ts = Lex.Tokenize("SELECT CASE WHEN"); ts.AddRange(c); ts.AddRange(Lex.Tokenize("THEN 1 ELSE 0 END"));
        var r = Query(Lex.Emit(new Xlator(this, ps).Expr(ts)), ps);
        return r.Rows.Count > 0 && r.Rows[0][0] is long l && l != 0;
    }

    static string W(List<T> s, int i) => i < s.Count && s[i].K == K.Id ? s[i].V.ToUpperInvariant() : "";

    Res Done(ushort cmd = 0) => new Res { Cmd = cmd };

    Res Stmt(List<T> s, Dictionary<string, object> ps)
    {
        switch (W(s, 0))
        {
            case "SELECT": return Select(s, ps);
            case "INSERT": case "DELETE": case "UPDATE": return Dml(s, ps);
            case "CREATE": return Create(s, ps);
            case "ALTER": return Alter(s, ps);
            case "DROP": return Drop(s);
            case "EXEC": return Execute(s);
            case "BACKUP":
                {
                    // The file written is a SQLite copy made by VACUUM INTO, and an existing file
                    // is deleted first, whereas SQL Server writes its own backup format and by
                    // default appends to an existing file.
                    var path = s.FirstOrDefault(t => t.K == K.Str)?.V ?? throw new TsqlError(102, "Incorrect syntax near 'BACKUP'.");
                    path = path.Replace('\\', '/'); if (File.Exists(path)) File.Delete(path);
                    Exec($"VACUUM INTO '{path.Replace("'", "''")}'"); return Done();
                }
        }
        throw new TsqlError(102, $"Incorrect syntax near '{s[0].V}'.");
    }

    // ---------- queries ----------
    Res Select(List<T> s, Dictionary<string, object> ps)
    {
        var xl = new Xlator(this, ps);
        var ts = xl.Expr(s);
        int into = -1, d = 0;
        for (int k = 0; k < ts.Count; k++)
        {
            if (ts[k].IsOp("(")) d++; else if (ts[k].IsOp(")")) d--;
            else if (d == 0 && ts[k].Is("FROM")) break;
            else if (d == 0 && ts[k].Is("INTO")) { into = k; break; }
        }
        if (into > 0)
        {
            string tn = Lex.Render(ts[into + 1]);
            ts.RemoveRange(into, 2);
            var r = Query(Lex.Emit(ts), ps, SELECT);
            var cols = Shape(r, Hints(ts, xl));
            var defs = new List<string>();
            for (int i = 0; i < cols.Length; i++)
                defs.Add(Render(new ColDef { Name = string.IsNullOrEmpty(cols[i].Name) ? "Column" + (i + 1) : cols[i].Name, Decl = r.Decls[i] ?? DeclOf(cols[i]) }));
            Exec($"CREATE TABLE {tn} ({string.Join(", ", defs)})");
            if (r.Rows.Count > 0)
            {
                string ins = $"INSERT INTO {tn} VALUES ({string.Join(", ", Enumerable.Range(1, cols.Length).Select(i => "@p" + i))})";
                foreach (var row in r.Rows)
                {
                    var p = new Dictionary<string, object>();
                    for (int i = 0; i < row.Length; i++) p["@p" + (i + 1)] = row[i];
                    Query(ins, p);
                }
            }
            return new Res { Cmd = INSERT, Count = r.Rows.Count };
        }
        var res = Query(Lex.Emit(ts), ps, SELECT);
        res.Cols = Shape(res, Hints(ts, xl));
        res.Count = res.Rows.Count;
        return res;
    }

    static string DeclOf(Col c) => c.T switch
    {
        TT.Int => "int", TT.SmallInt => "smallint", TT.BigInt => "bigint", TT.Real => "real", TT.Float => "float", TT.DateTime => "datetime",
        TT.Decimal => $"decimal({c.Prec},{c.Scale})", TT.VarBinary => "varbinary(-1)",
        _ => c.Len < 0 ? "nvarchar(-1)" : $"nvarchar({c.Len})"
    };

    // result column types: declared type, else a hint from the select list, else the values
    Col[] Shape(Res r, (string decl, bool noName)[] hints)
    {
        var cols = r.Cols;
        for (int i = 0; i < cols.Length; i++)
        {
            string hint = hints != null && i < hints.Length ? hints[i].decl : null;
            var c = Types.FromDecl(r.Decls[i]) ?? Types.FromDecl(hint) ?? Types.Infer(r.Rows, i);
            c.Name = cols[i].Name;
            if (hints != null && i < hints.Length && hints[i].noName && !r.Origins[i]) c.Name = "";
            cols[i] = c;
        }
        return cols;
    }

    static (string, bool)[] Hints(List<T> ts, Xlator xl)
    {
        if (!ts[0].Is("SELECT")) return null;
        int start = 1; if (start < ts.Count && (ts[start].Is("DISTINCT") || ts[start].Is("ALL"))) start++;
        int end = ts.Count, d = 0;
        for (int k = start; k < ts.Count; k++)
        {
            if (ts[k].IsOp("(")) d++; else if (ts[k].IsOp(")")) d--;
            else if (d == 0 && (ts[k].Is("FROM") || ts[k].Is("INTO") || ts[k].Is("WHERE") || ts[k].Is("LIMIT") || ts[k].Is("UNION") || ts[k].Is("ORDER") || ts[k].Is("GROUP"))) { end = k; break; }
            else if (d == 0 && ts[k].IsOp("*") && (k == start || ts[k - 1].IsOp(",") || ts[k - 1].IsOp("."))) return null;
        }
        var items = Lex.SplitCommas(ts, start, end);
        var res = new (string, bool)[items.Count];
        for (int i = 0; i < items.Count; i++)
        {
            var it = items[i]; bool alias = false;
            if (it.Count >= 2 && it[^2].Is("AS")) { it = it.GetRange(0, it.Count - 2); alias = true; }
            else if (it.Count >= 2 && it[^1].IsName && !it[^2].IsOp(".") && (it[^2].IsOp(")") || it[^2].IsName || it[^2].K is K.Str or K.Num)) { it = it.GetRange(0, it.Count - 1); alias = true; }
            bool plainCol = it.Count == 1 && it[0].IsName || it.Count == 3 && it[1].IsOp(".");
            string h = null;
            if (it.Count >= 3 && it[0].K == K.Id && it[1].IsOp("(") && Lex.Close(it, 1) == it.Count - 1)
            {
                string f = it[0].V.ToLowerInvariant(); int last = it.Count - 2;
                string argType = (last == 2 || (last == 4 && it[3].IsOp("."))) ? xl.ColType(it, last) : null;
                if (f == "count") h = "int";
                else if (f is "max" or "min") h = argType;
                else if (f == "sum" && argType != null)
                    h = Types.FromDecl(argType)?.T switch { TT.Int or TT.SmallInt => "int", TT.BigInt => "bigint", TT.Real or TT.Float => "float", TT.Decimal => "decimal(38," + Types.FromDecl(argType).Scale + ")", _ => null };
            }
            res[i] = (h, !alias && !plainCol);
        }
        return res;
    }

    Res Dml(List<T> s, Dictionary<string, object> ps)
    {
        string w = W(s, 0);
        var xl = new Xlator(this, ps);
        var ts = xl.Expr(s);
        if (w == "INSERT") InsertDates(ts);
        return Query(Lex.Emit(ts), ps, w switch { "INSERT" => INSERT, "DELETE" => DELETE, _ => UPDATE });
    }

    // INSERT INTO t [(cols)] VALUES (...): date literals into datetime columns get the stored form
    void InsertDates(List<T> ts)
    {
        int v = ts.FindIndex(t => t.Is("VALUES"));
        if (v < 0) return;
        int nameAt = 2; string schema = null;
        if (ts.Count > 4 && ts[3].IsOp(".")) { schema = ts[2].V; nameAt = 4; }
        var cols = Columns(schema, ts[nameAt].V);
        if (cols == null) return;
        List<string> names = ts[nameAt + 1].IsOp("(") && nameAt + 1 < v
            ? Lex.SplitCommas(ts, nameAt + 2, Lex.Close(ts, nameAt + 1)).Select(c => c.Count > 0 ? c[^1].V : "").ToList()
            : cols.Keys.ToList();
        for (int k = v + 1; k < ts.Count; k++)
        {
            if (!ts[k].IsOp("(")) continue;
            int close = Lex.Close(ts, k), pos = 0, dd = 0;
            for (int j = k + 1; j < close; j++)
            {
                if (ts[j].IsOp("(")) dd++; else if (ts[j].IsOp(")")) dd--;
                else if (dd == 0 && ts[j].IsOp(",")) pos++;
                else if (dd == 0 && ts[j].K == K.Str && pos < names.Count && cols.TryGetValue(names[pos], out var decl) && Types.IsDate(decl) && Conv.TryDate(ts[j].V, out var dt))
                    ts[j] = new T(K.Str, Conv.Canon(dt));
            }
            k = close;
        }
    }

    // ---------- DDL ----------
    static readonly HashSet<string> ColStop = new(StringComparer.OrdinalIgnoreCase) { "NOT", "NULL", "PRIMARY" };

    ColDef ParseCol(List<T> e, Dictionary<string, object> ps)
    {
        var c = new ColDef { Name = e[0].V };
        int k = 2;
        if (k < e.Count && e[k].IsOp("(")) k = Lex.Close(e, k) + 1;
        c.Decl = Xlator.TypeText(e, 1, k);
        while (k < e.Count)
        {
            var t = e[k];
            if (t.Is("NOT") && k + 1 < e.Count && e[k + 1].Is("NULL")) { c.NotNull = true; k += 2; }
            else if (t.Is("PRIMARY")) { c.Pk = true; k += 2; }
            else if (t.Is("DEFAULT"))
            {
                int j = k + 1;
                while (j < e.Count && !(e[j].K == K.Id && ColStop.Contains(e[j].V))) j = e[j].IsOp("(") ? Lex.Close(e, j) + 1 : j + 1;
                c.Default = Lex.Emit(new Xlator(this, ps).Expr(e.GetRange(k + 1, j - k - 1)));
                k = j;
            }
            else k++;
        }
        return c;
    }

    (string schema, string name, int end) ObjName(List<T> s, int at)
    {
        if (at + 2 < s.Count && s[at + 1].IsOp(".") && s[at + 2].IsName) return (s[at].V, s[at + 2].V, at + 3);
        return (null, s[at].V, at + 1);
    }
    static string QN(string schema, string name) => (schema == null ? "" : Q(schema) + ".") + Q(name);

    Res Create(List<T> s0, Dictionary<string, object> ps)
    {
        var s = Xlator.Names(s0);
        int k = 1;
        while (W(s, k) is "CLUSTERED" or "NONCLUSTERED") k++;
        switch (W(s, k))
        {
            case "TABLE":
                {
                    var (schema, name, end) = ObjName(s, k + 1);
                    var defs = Lex.SplitCommas(s, end + 1, Lex.Close(s, end)).Select(e => Render(ParseCol(e, ps)));
                    Exec($"CREATE TABLE {QN(schema, name)} ({string.Join(", ", defs)})");
                    return Done();
                }
            case "VIEW":
                {
                    var (schema, name, end) = ObjName(s, k + 1);
                    int asAt = s.FindIndex(end, t => t.Is("AS"));
                    Exec($"CREATE VIEW {QN(schema, name)} AS {Lex.Emit(new Xlator(this, ps).Expr(s.GetRange(asAt + 1, s.Count - asAt - 1)))}");
                    return Done();
                }
            case "INDEX":
                {
                    string iname = s[k + 1].V, tname = s[k + 3].V;
                    var cols = s.GetRange(k + 5, Lex.Close(s, k + 4) - k - 5);
                    Exec($"CREATE INDEX {Q(iname)} ON {Q(tname)} ({Lex.Emit(cols)})");
                    return Done();
                }
            case "SCHEMA":
                // A schema here is a separate SQLite file attached under the schema's name,
                // whereas in SQL Server a schema lives inside the database itself.
                Exec($"ATTACH DATABASE '{PathOf(Catalog, s[k + 1].V).Replace("'", "''")}' AS {Q(s[k + 1].V)}");
                return Done();
        }
        throw new TsqlError(102, $"Incorrect syntax near '{(k < s.Count ? s[k].V : "CREATE")}' (not supported by the stand-in).");
    }

    Res Drop(List<T> s0)
    {
        var s = Xlator.Names(s0);
        string kind = W(s, 1);
        switch (kind)
        {
            case "TABLE": case "VIEW":
                {
                    var (schema, name, _) = ObjName(s, 2);
                    try { Exec($"DROP {kind} {QN(schema, name)}"); }
                    catch (TsqlError e) when (e.No is 208 or 3701 || e.Message.StartsWith("use DROP"))
                    { throw new TsqlError(3701, $"Cannot drop the {kind.ToLowerInvariant()} '{name}', because it does not exist or you do not have permission."); }
                    return Done();
                }
            case "INDEX": // DROP INDEX i ON t
                {
                    // Only the form DROP INDEX i ON t is read here; SQL Server also accepts DROP
                    // INDEX t.i.
                    string iname = s[2].V, tname = s[4].V;
                    string real = IndexName(tname, iname) ?? throw new TsqlError(3701, $"Cannot drop the index '{tname}.{iname}', because it does not exist or you do not have permission.");
                    Exec("DROP INDEX " + Q(real));
                    return Done();
                }
        }
        throw new TsqlError(3701, $"Cannot drop the {kind.ToLowerInvariant()} '{(s.Count > 2 ? s[2].V : "")}', because it does not exist or you do not have permission.");
    }

    // SQL Server refuses to alter or drop a column that an index or key uses
    void NoDependentIndex(string schema, string table, string col)
    {
        string sp = schema == null ? "" : Q(schema) + ".";
        foreach (var ix in Query($"PRAGMA {sp}index_list({Q(table)})", null).Rows)
            foreach (var ic in Query($"PRAGMA {sp}index_info({Q((string)ix[1])})", null).Rows)
                if (string.Equals(ic[2] as string, col, StringComparison.OrdinalIgnoreCase))
                {
                    // An automatic key index is reported as PK_ plus the table name, whereas SQL
                    // Server's generated primary key names carry a further suffix.
                    string n = (string)ix[1]; if (n.StartsWith("sqlite_autoindex")) n = "PK_" + table;
                    throw new TsqlError(5074, $"The object '{n}' is dependent on column '{col}'.");
                }
    }

    string IndexName(string table, string name)
    {
        var r = Query($"SELECT name, tbl_name FROM sqlite_master WHERE type='index' AND name={Lex.Render(new T(K.Str, name))} COLLATE NOCASE", null).Rows;
        return r.Count > 0 && string.Equals((string)r[0][1], table, StringComparison.OrdinalIgnoreCase) ? (string)r[0][0] : null;
    }

    // ALTER TABLE t ADD c type | ADD CONSTRAINT pk PRIMARY KEY (c) | DROP COLUMN c | DROP CONSTRAINT pk | ALTER COLUMN c type
    // ALTER INDEX i ON t REORGANIZE | REBUILD [WITH (...)]: SQLite's REINDEX of that index
    Res Alter(List<T> s0, Dictionary<string, object> ps)
    {
        var s = Xlator.Names(s0);
        if (W(s, 1) == "INDEX")
        {
            string tname = s[4].V;
            if (Columns(null, tname) == null) throw new TsqlError(1088, $"Cannot find the object \"{tname}\" because it does not exist or you do not have permissions.");
            if (IndexName(tname, s[2].V) is not string real) throw new TsqlError(2727, $"Cannot find index '{s[2].V}'.");
            if (W(s, 5) is not ("REORGANIZE" or "REBUILD")) throw new TsqlError(102, $"Incorrect syntax near '{(s.Count > 5 ? s[5].V : tname)}'.");
            // REORGANIZE and REBUILD both become the same REINDEX, and any WITH options are not
            // read.
            Exec("REINDEX " + Q(real));
            return Done();
        }
        var (schema, table, k) = ObjName(s, 2);
        if (Columns(schema, table) == null) throw new TsqlError(4902, $"Cannot find the object \"{table}\" because it does not exist or you do not have permissions.");
        string qt = QN(schema, table);
        switch (W(s, k))
        {
            case "ADD":
                {
                    var e = s.GetRange(k + 1, s.Count - k - 1);
                    if (e[0].Is("CONSTRAINT"))
                    {
                        int open = e.FindIndex(t => t.IsOp("("));
                        var cols = Lex.SplitCommas(e, open + 1, Lex.Close(e, open)).Select(c => Q(c[0].V));
                        // Any ADD CONSTRAINT becomes a unique index over the listed columns, and
                        // in SQLite such an index admits NULLs, whereas SQL Server requires
                        // primary key columns to be NOT NULL.
                        Exec($"CREATE UNIQUE INDEX {QN(schema, e[1].V)} ON {Q(table)} ({string.Join(", ", cols)})");
                    }
                    else Exec($"ALTER TABLE {qt} ADD COLUMN {Render(ParseCol(e, ps))}");
                    return Done();
                }
            case "DROP":
                {
                    bool constraint = W(s, k + 1) == "CONSTRAINT";
                    string n = s[k + 2].V;
                    if (!constraint && Columns(schema, table).ContainsKey(n))
                    {
                        NoDependentIndex(schema, table, n);
                        Exec($"ALTER TABLE {qt} DROP COLUMN {Q(n)}");
                        colCache.Clear();
                    }
                    else if (IndexName(table, n) is string real) Exec("DROP INDEX " + (schema == null ? "" : Q(schema) + ".") + Q(real));
                    else if (!constraint) throw new TsqlError(4924, $"ALTER TABLE DROP COLUMN failed because column '{n}' does not exist in table '{table}'.");
                    else throw new TsqlError(3728, $"'{n}' is not a constraint.");
                    return Done();
                }
            case "ALTER":
                {
                    var cd = ParseCol(s.GetRange(k + 2, s.Count - k - 2), ps);
                    if (!Columns(schema, table).ContainsKey(cd.Name)) throw new TsqlError(4924, $"ALTER TABLE ALTER COLUMN failed because column '{cd.Name}' does not exist in table '{table}'.");
                    NoDependentIndex(schema, table, cd.Name);
                    Rebuild(schema, table, defs =>
                    {
                        foreach (var d in defs) if (d.Name.Equals(cd.Name, StringComparison.OrdinalIgnoreCase)) { d.Decl = cd.Decl; d.NotNull = cd.NotNull; }
                        return defs;
                    });
                    return Done();
                }
        }
        throw new TsqlError(102, $"Incorrect syntax near '{(k < s.Count ? s[k].V : table)}' (ALTER TABLE form not supported by the stand-in).");
    }

    // SQLite's way of changing a table: new table, copy, drop, rename, indexes back
    void Rebuild(string schema, string table, Func<List<ColDef>, List<ColDef>> change)
    {
        var old = ReadDefs(schema, table);
        var oldNames = old.Select(d => d.Name).ToList();
        var defs = change(old.Select(d => new ColDef { Name = d.Name, Decl = d.Decl, Default = d.Default, NotNull = d.NotNull, Pk = d.Pk }).ToList());
        var keep = defs.Where(d => oldNames.Contains(d.Name, StringComparer.OrdinalIgnoreCase)).Select(d => Q(d.Name)).ToList();
        string sp = schema == null ? "" : Q(schema) + ".", master = schema == null ? "main" : Q(schema);
        var idx = Query($"SELECT sql FROM {master}.sqlite_master WHERE type='index' AND tbl_name={Lex.Render(new T(K.Str, table))} AND sql IS NOT NULL", null).Rows.Select(r => (string)r[0]).ToList();
        Exec("PRAGMA legacy_alter_table=ON");
        Exec("SAVEPOINT rebuild");
        try
        {
            string tmp = "rebuild_" + Guid.NewGuid().ToString("N")[..8];
            Exec($"CREATE TABLE {sp}{Q(tmp)} ({string.Join(", ", defs.Select(Render))})");
            if (keep.Count > 0) Exec($"INSERT INTO {sp}{Q(tmp)} ({string.Join(", ", keep)}) SELECT {string.Join(", ", keep)} FROM {sp}{Q(table)}");
            Exec($"DROP TABLE {sp}{Q(table)}");
            Exec($"ALTER TABLE {sp}{Q(tmp)} RENAME TO {Q(table)}");
            foreach (var ix in idx) try { Exec(schema == null ? ix : ix.Replace("INDEX ", "INDEX " + sp)); } catch (TsqlError) { }
            Exec("RELEASE rebuild");
        }
        catch { Exec("ROLLBACK TO rebuild"); Exec("RELEASE rebuild"); throw; }
        finally { Exec("PRAGMA legacy_alter_table=OFF"); colCache.Clear(); }
    }

    // ---------- EXEC ----------
    // EXEC sp_rename 'table.column', 'new name', 'COLUMN'
    Res Execute(List<T> s)
    {
        // Only sp_rename of a column is accepted, and its third argument is not read, whereas SQL
        // Server's sp_rename also renames tables and other objects.
        if (!s[1].Is("sp_rename")) throw new TsqlError(2812, $"Could not find stored procedure '{s[1].V}'.");
        var args = Lex.SplitCommas(s, 2, s.Count).Select(a => a[0].V).ToList();
        var parts = Lex.Tokenize(args[0]).Where(t => t.IsName).Select(t => t.V).ToList();
        if (Columns(null, parts[^2])?.ContainsKey(parts[^1]) != true) throw new TsqlError(15248, "Either the parameter @objname is ambiguous or the claimed @objtype (COLUMN) is wrong.");
        Exec($"ALTER TABLE {Q(parts[^2])} RENAME COLUMN {Q(parts[^1])} TO {Q(args[1])}");
        colCache.Clear();
        return Done();
    }
}
