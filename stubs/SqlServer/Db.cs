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
    public int ErrNo; public string ErrMsg; public string NewDb, OldDb;
    public string[] Decls; public bool[] Origins;
}

sealed class TsqlError : Exception { public int No; public TsqlError(int no, string m) : base(m) { No = no; } }

sealed class ColDef { public string Name, Decl, Default, Collate; public bool NotNull, Pk, AutoInc, Unique; }

sealed class Db : ISchema, IDisposable
{
    public static string Folder;
    public string Catalog { get; private set; }
    public string DateFormat { get; set; } = "mdy";
    public bool NoCount, FmtOnly;
    SqliteConnection conn; sqlite3 H;
    readonly Dictionary<string, Dictionary<string, string>> colCache = new(StringComparer.OrdinalIgnoreCase);
    long cacheVer = -1;
    const ushort SELECT = 0xC1, INSERT = 0xC3, DELETE = 0xC4, UPDATE = 0xC5;

    public Db(string catalog) => Open(catalog);

    static string FileName(string s) => new string(s.Select(c => char.IsLetterOrDigit(c) || c is '_' or '-' ? c : '_').ToArray());
    static string PathOf(string catalog, string schema) => System.IO.Path.Combine(Folder, FileName(catalog) + (schema == null ? "" : "#" + FileName(schema)) + ".db");
    static string Q(string n) => "\"" + n.Replace("\"", "\"\"") + "\"";

    public void Open(string catalog)
    {
        conn?.Dispose();
        Catalog = string.IsNullOrEmpty(catalog) ? "master" : catalog;
        conn = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = PathOf(Catalog, null), Pooling = false, DefaultTimeout = 60 }.ToString());
        conn.Open(); H = conn.Handle; colCache.Clear();
        raw.sqlite3_db_config(H, 1013, 0, out int _); raw.sqlite3_db_config(H, 1014, 0, out int _); // no "x" as string literal
        Funcs.Register(conn, this);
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

    public void Reset()
    {
        NoCount = false; FmtOnly = false; DateFormat = "mdy";
        foreach (var r in Query("SELECT name FROM temp.sqlite_master WHERE type='table' AND name LIKE '#%'", null).Rows) Exec("DROP TABLE temp." + Q((string)r[0]));
    }

    void SysViews()
    {
        Exec("CREATE TEMP VIEW sys_objects AS SELECT rowid AS object_id, name COLLATE SQLCI AS name, (CASE type WHEN 'table' THEN 'U' ELSE 'V' END) COLLATE SQLCI AS type " +
             "FROM main.sqlite_master WHERE type IN ('table','view') AND substr(name,1,7) <> 'sqlite_'");
        Exec("CREATE TEMP VIEW sys_columns AS SELECT m.rowid AS object_id, p.name COLLATE SQLCI AS name, tsql_typeid(p.type) AS system_type_id " +
             "FROM main.sqlite_master m JOIN pragma_table_info(m.name, 'main') p WHERE m.type IN ('table','view') AND substr(m.name,1,7) <> 'sqlite_'");
        Exec("CREATE TEMP TABLE sys_types (system_type_id int, name nvarchar(128) COLLATE SQLCI)");
        foreach (var t in Types.SysTypes) Exec($"INSERT INTO sys_types VALUES ({t.id}, '{t.name}')");
        Exec("CREATE TEMP VIEW sys_indexes AS SELECT t.rowid AS object_id, (CASE WHEN substr(i.name, 1, length(t.name) + 1) = t.name || '$' THEN substr(i.name, length(t.name) + 2) ELSE i.name END) COLLATE SQLCI AS name, " +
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
            var r = Query($"PRAGMA {(schema == null ? "" : Q(schema) + ".")}table_info({Q(table)})", null, 0, false);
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
        var sql = Query($"SELECT sql FROM {s}sqlite_master WHERE type='table' AND name={Lex.Render(new T(K.Str, table))}", null).Rows[0][0] as string ?? "";
        int pks = r.Rows.Count(x => (long)x[5] > 0);
        return r.Rows.Select(x => new ColDef
        {
            Name = (string)x[1], Decl = x[2] as string ?? "", NotNull = (long)x[3] != 0, Default = x[4] as string,
            Pk = pks == 1 && (long)x[5] > 0, AutoInc = pks == 1 && (long)x[5] > 0 && sql.Contains("AUTOINCREMENT", StringComparison.OrdinalIgnoreCase),
            Collate = sql.Contains(Q((string)x[1]) + " ") && Types.IsText(x[2] as string) && !sql.Contains("SQLCI") ? "BINARY" : null
        }).ToList();
    }

    static string Render(ColDef c)
    {
        var sb = new StringBuilder(Q(c.Name)).Append(' ').Append(c.AutoInc ? "INTEGER" : c.Decl);
        if (!c.AutoInc && Types.IsText(c.Decl)) sb.Append(" COLLATE ").Append(c.Collate ?? "SQLCI");
        if (c.Pk) sb.Append(" PRIMARY KEY").Append(c.AutoInc ? " AUTOINCREMENT" : "");
        if (c.Unique) sb.Append(" UNIQUE");
        if (c.NotNull) sb.Append(" NOT NULL");
        if (c.Default != null) sb.Append(" DEFAULT (").Append(c.Default).Append(')');
        int n = Types.CheckLen(c.Decl);
        if (n > 0) sb.Append($" CONSTRAINT {Q("len_" + c.Name)} CHECK (length({(Types.IsBinary(c.Decl) ? Q(c.Name) : "rtrim(" + Q(c.Name) + ", ' ')")}) <= {n})");
        return sb.ToString();
    }

    // ---------- low level ----------
    public void Exec(string sql) => Query(sql, null);

    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    static object Bindable(object v) => v switch
    {
        null or DBNull => null,
        bool b => b ? 1L : 0L,
        DateTime d => Conv.Canon(d),
        decimal m => (double)m,
        int or short or byte or long => Convert.ToInt64(v),
        float f => (double)f,
        Guid g => g.ToString().ToUpperInvariant(),
        _ => v
    };

    public Res Query(string sql, IDictionary<string, object> ps, ushort cmd = 0, bool attach = true)
    {
        for (int attempt = 0; ; attempt++)
        {
            int rc = raw.sqlite3_prepare_v2(H, sql, out sqlite3_stmt st, out string tail);
            if (rc != raw.SQLITE_OK)
            {
                string m = raw.sqlite3_errmsg(H).utf8_to_string();
                if (attach && attempt < 3 && TryAttach(m, sql)) continue;
                throw Map(m, sql);
            }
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
                    res.Origins = new bool[nc];
                    for (int i = 0; i < nc; i++)
                    {
                        string org = raw.sqlite3_column_origin_name(st, i).utf8_to_string();
                        res.Origins[i] = org != null;
                        if (org != null && res.Cols[i].Name.StartsWith(org + ":") && res.Cols[i].Name[(org.Length + 1)..].All(char.IsDigit)) res.Cols[i].Name = org;
                    }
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
    }

    bool TryAttach(string m, string sql)
    {
        string schema = null;
        if (m.StartsWith("unknown database ")) schema = m[17..].Trim().Trim('"');
        else if (m.StartsWith("no such table: ") && m.IndexOf('.') is int p && p > 15) schema = m[15..p];
        if (schema == null || schema is "main" or "temp" || raw.sqlite3_get_autocommit(H) == 0) return false;
        // only a schema that names a table (FROM/JOIN/INTO/UPDATE/TABLE s.t), not a table alias
        if (!System.Text.RegularExpressions.Regex.IsMatch(sql, @"(\bFROM|JOIN|INTO|UPDATE|TABLE)[\s(]*[\[""]?" + System.Text.RegularExpressions.Regex.Escape(schema) + @"[\]""]?\s*\.", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) return false;
        foreach (var r in Query("PRAGMA database_list", null).Rows) if (string.Equals((string)r[1], schema, StringComparison.OrdinalIgnoreCase)) return false;
        Exec($"ATTACH DATABASE '{PathOf(Catalog, schema).Replace("'", "''")}' AS {Q(schema)}");
        return true;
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
        if (m.StartsWith("UNIQUE constraint failed") || m.StartsWith("PRIMARY KEY")) return new TsqlError(2627, $"Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key ({m}).");
        if (m.StartsWith("NOT NULL constraint failed: ")) { var c = After("NOT NULL constraint failed: "); return new TsqlError(515, $"Cannot insert the value NULL into column '{Last(c)}', table '{c.Split('.')[0]}'; column does not allow nulls."); }
        if (m.StartsWith("CHECK constraint failed: len_")) return new TsqlError(8152, $"String or binary data would be truncated (column '{After("CHECK constraint failed: len_")}').");
        if (m.StartsWith("no such index: ")) return new TsqlError(3701, $"Cannot drop the index '{After("no such index: ")}', because it does not exist or you do not have permission.");
        if (m.StartsWith("no such view: ")) return new TsqlError(3701, $"Cannot drop the view '{After("no such view: ")}', because it does not exist or you do not have permission.");
        if (m.Contains("syntax error")) return new TsqlError(102, $"Incorrect syntax ({m}) in: {sql}");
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

    static bool Single(List<T> s, string w) => s.Count == 1 && s[0].Is(w);

    int Unit(List<List<T>> st, int i, bool skip, Dictionary<string, object> ps, List<Res> outp)
    {
        var s = st[i];
        if (Single(s, "BEGIN") || (s.Count == 2 && s[0].Is("BEGIN") && s[1].Is("TRY")))
        {
            i++;
            while (i < st.Count && !Single(st[i], "END") && !(st[i].Count == 2 && st[i][0].Is("END"))) i = Unit(st, i, skip, ps, outp);
            return i + 1;
        }
        if (s[0].Is("IF"))
        {
            bool c = !skip && Cond(s.GetRange(1, s.Count - 1), ps);
            i = i + 1 < st.Count ? Unit(st, i + 1, skip || !c, ps, outp) : i + 1;
            if (i < st.Count && Single(st[i], "ELSE")) i = Unit(st, i + 1, skip || c, ps, outp);
            return i;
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

    object Scalar(List<T> expr, Dictionary<string, object> ps)
    {
        var ts = Lex.Tokenize("SELECT"); ts.AddRange(expr);
        var r = Query(Lex.Emit(new Xlator(this, ps).Expr(ts)), ps);
        return r.Rows.Count > 0 ? r.Rows[0][0] : null;
    }

    static string W(List<T> s, int i) => i < s.Count && s[i].K == K.Id ? s[i].V.ToUpperInvariant() : "";

    Res Done(ushort cmd = 0) => new Res { Cmd = cmd };

    Res Stmt(List<T> s, Dictionary<string, object> ps)
    {
        switch (W(s, 0))
        {
            case "SELECT": case "WITH": return Select(s, ps);
            case "INSERT": case "DELETE": case "MERGE": return Dml(s, ps);
            case "UPDATE": return W(s, 1) == "STATISTICS" ? Done() : Dml(s, ps);
            case "CREATE": return Create(s, ps);
            case "ALTER": return Alter(s, ps);
            case "DROP": return Drop(s);
            case "TRUNCATE": { var n = Xlator.Names(s); Query("DELETE FROM " + Lex.Emit(n.GetRange(2, n.Count - 2)), null); return Done(); }
            case "EXEC": case "EXECUTE": return Execute(s, ps);
            case "SET": return Set(s, ps);
            case "DECLARE":
                foreach (var d in Lex.SplitCommas(s, 1, s.Count))
                {
                    if (d.Count == 0 || d[0].K != K.Par) continue;
                    int eq = d.FindIndex(t => t.IsOp("="));
                    ps[d[0].V] = eq > 0 ? Scalar(d.GetRange(eq + 1, d.Count - eq - 1), ps) : null;
                }
                return Done();
            case "USE":
                {
                    string old = Catalog; Open(s[1].V); CheckCache();
                    return new Res { NewDb = Catalog, OldDb = old };
                }
            case "BACKUP":
                {
                    var path = s.FirstOrDefault(t => t.K == K.Str)?.V ?? throw new TsqlError(102, "Incorrect syntax near 'BACKUP'.");
                    path = path.Replace('\\', '/'); if (File.Exists(path)) File.Delete(path);
                    Exec($"VACUUM INTO '{path.Replace("'", "''")}'"); return Done();
                }
            case "RAISERROR":
                {
                    var m = s.FirstOrDefault(t => t.K == K.Str)?.V ?? "";
                    throw new TsqlError(50000, m);
                }
            case "PRINT": case "DBCC": case "CHECKPOINT": case "RETURN": case "GRANT": case "DENY": case "REVOKE": case "ELSE": case "END":
                return Done();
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
            int nameEnd = into + 2;
            if (nameEnd + 1 < ts.Count && ts[nameEnd].IsOp(".")) nameEnd += 2;
            var target = ts.GetRange(into + 1, nameEnd - into - 1);
            ts.RemoveRange(into, nameEnd - into);
            var r = Query(Lex.Emit(ts), ps, SELECT);
            var cols = Shape(r, Hints(ts, xl));
            var defs = new List<string>();
            for (int i = 0; i < cols.Length; i++)
                defs.Add(Render(new ColDef { Name = string.IsNullOrEmpty(cols[i].Name) ? "Column" + (i + 1) : cols[i].Name, Decl = r.Decls[i] ?? DeclOf(cols[i]) }));
            string tn = Lex.Emit(target);
            Exec($"CREATE {(target[^1].V.StartsWith('#') ? "TEMP " : "")}TABLE {tn} ({string.Join(", ", defs)})");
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
        if (FmtOnly) res.Rows.Clear();
        return res;
    }

    static string DeclOf(Col c) => c.T switch
    {
        TT.Int => "int", TT.SmallInt => "smallint", TT.TinyInt => "tinyint", TT.BigInt => "bigint", TT.Real => "real", TT.Float => "float",
        TT.Bit => "bit", TT.DateTime => "datetime", TT.SmallDateTime => "smalldatetime", TT.Date => "date", TT.Money => "money",
        TT.Decimal => $"decimal({c.Prec},{c.Scale})", TT.VarBinary => c.Len < 0 ? "varbinary(-1)" : $"varbinary({c.Len})",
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
            if (c.T == TT.NVarChar && c.Len > 0)
            {
                int max = 0; foreach (var row in r.Rows) if (row[i] != null) max = Math.Max(max, Conv.Str(row[i]).Length);
                if (max > c.Len) c.Len = max > 4000 ? -1 : 4000;
            }
            if (c.T == TT.VarBinary && c.Len > 0 && r.Rows.Any(row => row[i] is byte[] b && b.Length > c.Len)) c.Len = -1;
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
                    h = Types.FromDecl(argType)?.T switch { TT.Int or TT.SmallInt or TT.TinyInt => "int", TT.BigInt => "bigint", TT.Real or TT.Float => "float", TT.Money => "money", TT.Decimal => "decimal(38," + Types.FromDecl(argType).Scale + ")", _ => null };
                else if (f == "tsql_cast" && it[last].K == K.Str) h = it[last].V;
            }
            res[i] = (h, !alias && !plainCol);
        }
        return res;
    }

    Res Dml(List<T> s, Dictionary<string, object> ps)
    {
        s = new List<T>(s);
        string w = W(s, 0);
        if (w == "INSERT" && W(s, 1) != "INTO") s.Insert(1, new T(K.Id, "INTO"));
        if (w == "DELETE" && W(s, 1) != "FROM") s.Insert(1, new T(K.Id, "FROM"));
        var xl = new Xlator(this, ps);
        var ts = xl.Expr(s);
        if (w == "INSERT") InsertDates(ts);
        if (FmtOnly) return Done();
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
                else if (dd == 0 && ts[j].K == K.Str && pos < names.Count && cols.TryGetValue(names[pos], out var decl) && Types.IsDate(decl) && Conv.TryDate(ts[j].V, DateFormat, out var dt))
                    ts[j] = new T(K.Str, Conv.Canon(dt));
            }
            k = close;
        }
    }

    // ---------- DDL ----------
    static readonly HashSet<string> ColStop = new(StringComparer.OrdinalIgnoreCase) { "NOT", "NULL", "PRIMARY", "UNIQUE", "CONSTRAINT", "CHECK", "REFERENCES", "IDENTITY", "COLLATE", "DEFAULT", "ROWGUIDCOL", "SPARSE", "WITH", "FOREIGN" };

    ColDef ParseCol(List<T> e, Dictionary<string, object> ps)
    {
        if (e.Count < 2 || e[1].Is("AS")) return null;
        var c = new ColDef { Name = e[0].V };
        int k = 2;
        if (k < e.Count && e[k].Is("PRECISION")) k++;
        if (k < e.Count && e[k].Is("VARYING")) k++;
        if (k < e.Count && e[k].IsOp("(")) k = Lex.Close(e, k) + 1;
        c.Decl = Xlator.TypeText(e, 1, k);
        if (c.Decl.StartsWith("double precision", StringComparison.OrdinalIgnoreCase)) c.Decl = "float";
        while (k < e.Count)
        {
            var t = e[k];
            if (t.Is("NOT") && k + 1 < e.Count && e[k + 1].Is("NULL")) { c.NotNull = true; k += 2; }
            else if (t.Is("IDENTITY")) { c.AutoInc = true; k++; if (k < e.Count && e[k].IsOp("(")) k = Lex.Close(e, k) + 1; }
            else if (t.Is("PRIMARY")) { c.Pk = true; k += 2; }
            else if (t.Is("UNIQUE")) { c.Unique = true; k++; }
            else if (t.Is("CONSTRAINT")) k += 2;
            else if (t.Is("COLLATE")) { c.Collate = e[k + 1].V.Contains("_CS", StringComparison.OrdinalIgnoreCase) || e[k + 1].V.Contains("BIN", StringComparison.OrdinalIgnoreCase) ? "BINARY" : "SQLCI"; k += 2; }
            else if (t.Is("DEFAULT"))
            {
                int j = k + 1;
                if (j < e.Count && e[j].Is("NULL")) { k = j + 1; continue; }
                while (j < e.Count && !(e[j].K == K.Id && ColStop.Contains(e[j].V))) j = e[j].IsOp("(") ? Lex.Close(e, j) + 1 : j + 1;
                c.Default = Lex.Emit(new Xlator(this, ps).Expr(e.GetRange(k + 1, j - k - 1)));
                k = j;
            }
            else if ((t.Is("CHECK") || t.Is("WITH")) && k + 1 < e.Count && e[k + 1].IsOp("(")) k = Lex.Close(e, k + 1) + 1;
            else if (t.Is("REFERENCES") || t.Is("FOREIGN"))
            {
                k++;
                while (k < e.Count && !(e[k].K == K.Id && ColStop.Contains(e[k].V))) k = e[k].IsOp("(") ? Lex.Close(e, k) + 1 : k + 1;
            }
            else k++;
        }
        if (c.AutoInc && Types.Parse(c.Decl).name is not ("int" or "integer" or "bigint" or "smallint" or "tinyint" or "numeric" or "decimal")) c.AutoInc = false;
        return c;
    }

    // table constraint -> SQLite text (or null to drop it)
    static string TableConstraint(List<T> e, out List<string> pkCols)
    {
        pkCols = null;
        int k = 0; if (e[0].Is("CONSTRAINT")) k = 2;
        if (k >= e.Count) return null;
        bool pk = e[k].Is("PRIMARY"), uq = e[k].Is("UNIQUE");
        if (!pk && !uq) return null;
        int open = e.FindIndex(k, t => t.IsOp("("));
        if (open < 0) return null;
        var cols = Lex.SplitCommas(e, open + 1, Lex.Close(e, open)).Select(c => c[0].V).ToList();
        if (pk) pkCols = cols;
        return (pk ? "PRIMARY KEY (" : "UNIQUE (") + string.Join(", ", cols.Select(Q)) + ")";
    }

    static bool IsConstraint(List<T> e) => e.Count > 0 && (e[0].Is("CONSTRAINT") || e[0].Is("PRIMARY") || e[0].Is("UNIQUE") || e[0].Is("FOREIGN") || e[0].Is("CHECK") || e[0].Is("INDEX"));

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
        if (W(s, 1) == "OR" && W(s, 2) == "ALTER") k = 3;
        bool unique = false;
        while (W(s, k) is "UNIQUE" or "CLUSTERED" or "NONCLUSTERED") { if (W(s, k) == "UNIQUE") unique = true; k++; }
        switch (W(s, k))
        {
            case "TABLE":
                {
                    var (schema, name, end) = ObjName(s, k + 1);
                    if (end >= s.Count || !s[end].IsOp("(")) throw new TsqlError(102, "Incorrect syntax near CREATE TABLE.");
                    var els = Lex.SplitCommas(s, end + 1, Lex.Close(s, end));
                    var defs = new List<ColDef>(); var cons = new List<string>(); List<string> pkCols = null;
                    foreach (var e in els)
                    {
                        if (IsConstraint(e)) { var c = TableConstraint(e, out var pc); if (pc != null) pkCols = pc; else if (c != null) cons.Add(c); }
                        else if (ParseCol(e, ps) is ColDef cd) defs.Add(cd);
                    }
                    if (pkCols == null && defs.Count(d => d.Pk) > 1) { pkCols = defs.Where(d => d.Pk).Select(d => d.Name).ToList(); }
                    var ai = defs.FirstOrDefault(d => d.AutoInc);
                    if (ai != null && (pkCols == null || (pkCols.Count == 1 && pkCols[0].Equals(ai.Name, StringComparison.OrdinalIgnoreCase))) && !defs.Any(d => d.Pk && d != ai))
                    { ai.Pk = true; pkCols = null; }
                    else if (ai != null) ai.AutoInc = false;
                    if (pkCols != null) { foreach (var d in defs) d.Pk = false; cons.Insert(0, "PRIMARY KEY (" + string.Join(", ", pkCols.Select(Q)) + ")"); }
                    bool temp = name.StartsWith('#');
                    Exec($"CREATE {(temp ? "TEMP " : "")}TABLE {QN(schema, name)} ({string.Join(", ", defs.Select(Render).Concat(cons))})");
                    return Done();
                }
            case "VIEW":
                {
                    var (schema, name, end) = ObjName(s, k + 1);
                    int asAt = s.FindIndex(end, t => t.Is("AS"));
                    if (k == 3) Exec($"DROP VIEW IF EXISTS {QN(schema, name)}");
                    Exec($"CREATE VIEW {QN(schema, name)} AS {Lex.Emit(new Xlator(this, ps).Expr(s.GetRange(asAt + 1, s.Count - asAt - 1)))}");
                    return Done();
                }
            case "INDEX":
                {
                    string iname = s[k + 1].V;
                    var (schema, tname, end) = ObjName(s, k + 3);
                    var cols = s.GetRange(end + 1, Lex.Close(s, end) - end - 1);
                    if (Query($"SELECT tbl_name FROM {(schema == null ? "main" : Q(schema))}.sqlite_master WHERE type='index' AND name={Lex.Render(new T(K.Str, iname))}", null).Rows is { Count: > 0 } ex
                        && !string.Equals((string)ex[0][0], tname, StringComparison.OrdinalIgnoreCase)) iname = tname + "$" + iname;
                    Exec($"CREATE {(unique ? "UNIQUE " : "")}INDEX {QN(schema, iname)} ON {Q(tname)} ({Lex.Emit(cols)})");
                    return Done();
                }
            case "SCHEMA":
                if (raw.sqlite3_get_autocommit(H) != 0) Exec($"ATTACH DATABASE '{PathOf(Catalog, s[k + 1].V).Replace("'", "''")}' AS {Q(s[k + 1].V)}");
                return Done();
            case "DATABASE":
                if (File.Exists(PathOf(s[k + 1].V, null))) throw new TsqlError(1801, $"Database '{s[k + 1].V}' already exists. Choose a different database name.");
                using (var c = new SqliteConnection("Data Source=" + PathOf(s[k + 1].V, null))) { c.Open(); using var cmd = c.CreateCommand(); cmd.CommandText = "PRAGMA user_version=1"; cmd.ExecuteNonQuery(); }
                return Done();
        }
        throw new TsqlError(102, $"Incorrect syntax near '{(k < s.Count ? s[k].V : "CREATE")}' (not supported by the stand-in).");
    }

    Res Drop(List<T> s0)
    {
        var s = Xlator.Names(s0);
        string kind = W(s, 1); int k = 2; bool ifx = false;
        if (W(s, 2) == "IF" && W(s, 3) == "EXISTS") { ifx = true; k = 4; }
        switch (kind)
        {
            case "TABLE": case "VIEW":
                foreach (var part in Lex.SplitCommas(s, k, s.Count))
                {
                    var (schema, name, _) = ObjName(part, 0);
                    try { Exec($"DROP {kind} {(ifx ? "IF EXISTS " : "")}{QN(schema, name)}"); }
                    catch (TsqlError e) when (e.No is 208 or 3701 || e.Message.StartsWith("use DROP"))
                    { throw new TsqlError(3701, $"Cannot drop the {kind.ToLowerInvariant()} '{name}', because it does not exist or you do not have permission."); }
                }
                return Done();
            case "INDEX":
                foreach (var part in Lex.SplitCommas(s, k, s.Count))
                {
                    string iname, tname;
                    if (part.Count >= 3 && part[1].IsOp(".")) { tname = part[0].V; iname = part[2].V; }
                    else { iname = part[0].V; tname = part.Count >= 3 && part[1].Is("ON") ? part[2].V : null; }
                    string real = IndexName(tname, iname);
                    if (real == null) { if (ifx) continue; throw new TsqlError(3701, $"Cannot drop the index '{(tname == null ? "" : tname + ".")}{iname}', because it does not exist or you do not have permission."); }
                    Exec("DROP INDEX " + Q(real));
                }
                return Done();
            case "DATABASE":
                {
                    string name = s[k].V;
                    if (name.Equals(Catalog, StringComparison.OrdinalIgnoreCase)) throw new TsqlError(3702, $"Cannot drop database \"{name}\" because it is currently in use.");
                    string main = PathOf(name, null);
                    if (!File.Exists(main)) { if (ifx) return Done(); throw new TsqlError(3701, $"Cannot drop the database '{name}', because it does not exist or you do not have permission."); }
                    foreach (var f in Directory.GetFiles(Folder, FileName(name) + ".db*").Concat(Directory.GetFiles(Folder, FileName(name) + "#*"))) File.Delete(f);
                    return Done();
                }
            case "SCHEMA": case "STATISTICS": return Done();
        }
        throw new TsqlError(3701, $"Cannot drop the {kind.ToLowerInvariant()} '{(k < s.Count ? s[k].V : "")}', because it does not exist or you do not have permission.");
    }

    // SQL Server refuses to alter or drop a column that an index or key uses
    void NoDependentIndex(string schema, string table, string col)
    {
        string sp = schema == null ? "" : Q(schema) + ".";
        foreach (var ix in Query($"PRAGMA {sp}index_list({Q(table)})", null).Rows)
            foreach (var ic in Query($"PRAGMA {sp}index_info({Q((string)ix[1])})", null).Rows)
                if (string.Equals(ic[2] as string, col, StringComparison.OrdinalIgnoreCase))
                {
                    string n = (string)ix[1]; if (n.StartsWith("sqlite_autoindex")) n = "PK_" + table; else if (n.StartsWith(table + "$")) n = n[(table.Length + 1)..];
                    throw new TsqlError(5074, $"The object '{n}' is dependent on column '{col}'.");
                }
    }

    string IndexName(string table, string name)
    {
        foreach (var cand in new[] { name, table + "$" + name })
        {
            var r = Query($"SELECT name, tbl_name FROM sqlite_master WHERE type='index' AND name={Lex.Render(new T(K.Str, cand))} COLLATE NOCASE", null).Rows;
            if (r.Count > 0 && (table == null || string.Equals((string)r[0][1], table, StringComparison.OrdinalIgnoreCase))) return (string)r[0][0];
        }
        return null;
    }

    Res Alter(List<T> s0, Dictionary<string, object> ps)
    {
        var s = Xlator.Names(s0);
        string kind = W(s, 1);
        if (kind is "INDEX" or "DATABASE") return Done();
        if (kind == "VIEW") { var c = new List<T>(s0); c[0] = new T(K.Id, "CREATE"); c.InsertRange(1, Lex.Tokenize("OR ALTER")); return Create(c, ps); }
        if (kind != "TABLE") throw new TsqlError(102, $"Incorrect syntax near '{s[1].V}'.");
        var (schema, table, k) = ObjName(s, 2);
        if (Columns(schema, table) == null) throw new TsqlError(4902, $"Cannot find the object \"{table}\" because it does not exist or you do not have permissions.");
        if (W(s, k) == "WITH" && W(s, k + 1) is "CHECK" or "NOCHECK") k += 2;
        string qt = QN(schema, table);
        switch (W(s, k))
        {
            case "ADD":
                foreach (var e in Lex.SplitCommas(s, k + 1, s.Count))
                {
                    if (e.Count > 0 && e[0].Is("COLUMN")) e.RemoveAt(0);
                    if (IsConstraint(e))
                    {
                        int j = e[0].Is("CONSTRAINT") ? 2 : 0;
                        string cname = j == 2 ? e[1].V : null;
                        if (e[j].Is("PRIMARY") || e[j].Is("UNIQUE"))
                        {
                            int open = e.FindIndex(j, t => t.IsOp("("));
                            var cols = Lex.SplitCommas(e, open + 1, Lex.Close(e, open)).Select(c => Q(c[0].V));
                            cname ??= (e[j].Is("PRIMARY") ? "PK_" : "UQ_") + table;
                            Exec($"CREATE UNIQUE INDEX {QN(schema, cname)} ON {Q(table)} ({string.Join(", ", cols)})");
                        }
                        else if (e[j].Is("DEFAULT"))
                        {
                            int forAt = e.FindIndex(t => t.Is("FOR"));
                            string dflt = Lex.Emit(new Xlator(this, ps).Expr(e.GetRange(j + 1, forAt - j - 1)));
                            string col = e[forAt + 1].V;
                            Rebuild(schema, table, defs => { foreach (var d in defs) if (d.Name.Equals(col, StringComparison.OrdinalIgnoreCase)) d.Default = dflt; return defs; });
                        }
                        continue;
                    }
                    var cd = ParseCol(e, ps);
                    if (cd == null) continue;
                    if (cd.Pk || cd.Unique || cd.AutoInc || (cd.NotNull && cd.Default == null))
                    { var c2 = cd; Rebuild(schema, table, defs => { defs.Add(c2); return defs; }); }
                    else Exec($"ALTER TABLE {qt} ADD COLUMN {Render(cd)}");
                }
                return Done();
            case "DROP":
                {
                    int j = k + 1; bool constraint = false;
                    if (W(s, j) == "COLUMN") j++; else if (W(s, j) == "CONSTRAINT") { j++; constraint = true; }
                    bool ifx = W(s, j) == "IF" && W(s, j + 1) == "EXISTS"; if (ifx) j += 2;
                    foreach (var e in Lex.SplitCommas(s, j, s.Count))
                    {
                        string n = e[0].V;
                        var cols = Columns(schema, table);
                        if (!constraint && cols.ContainsKey(n))
                        {
                            NoDependentIndex(schema, table, n);
                            try { Exec($"ALTER TABLE {qt} DROP COLUMN {Q(n)}"); }
                            catch (TsqlError) { Rebuild(schema, table, defs => defs.Where(d => !d.Name.Equals(n, StringComparison.OrdinalIgnoreCase)).ToList()); }
                            colCache.Clear();
                        }
                        else if (IndexName(table, n) is string real) Exec("DROP INDEX " + (schema == null ? "" : Q(schema) + ".") + Q(real));
                        else if (!ifx && !constraint) throw new TsqlError(4924, $"ALTER TABLE DROP COLUMN failed because column '{n}' does not exist in table '{table}'.");
                        else if (!ifx) throw new TsqlError(3728, $"'{n}' is not a constraint.");
                    }
                    return Done();
                }
            case "ALTER":
                {
                    int j = k + 1; if (W(s, j) == "COLUMN") j++;
                    var cd = ParseCol(s.GetRange(j, s.Count - j), ps);
                    if (!Columns(schema, table).ContainsKey(cd.Name)) throw new TsqlError(4924, $"ALTER TABLE ALTER COLUMN failed because column '{cd.Name}' does not exist in table '{table}'.");
                    NoDependentIndex(schema, table, cd.Name);
                    Rebuild(schema, table, defs =>
                    {
                        foreach (var d in defs) if (d.Name.Equals(cd.Name, StringComparison.OrdinalIgnoreCase)) { d.Decl = cd.Decl; d.NotNull = cd.NotNull; d.Collate = cd.Collate; d.AutoInc = d.AutoInc && cd.Decl.Contains("int", StringComparison.OrdinalIgnoreCase); }
                        return defs;
                    });
                    return Done();
                }
            case "NOCHECK": case "CHECK": case "ENABLE": case "DISABLE": case "SET": return Done();
        }
        throw new TsqlError(102, $"Incorrect syntax near '{(k < s.Count ? s[k].V : table)}' (ALTER TABLE form not supported by the stand-in).");
    }

    // SQLite's way of changing a table: new table, copy, drop, rename, indexes back
    void Rebuild(string schema, string table, Func<List<ColDef>, List<ColDef>> change)
    {
        var old = ReadDefs(schema, table);
        var oldNames = old.Select(d => d.Name).ToList();
        var defs = change(old.Select(d => new ColDef { Name = d.Name, Decl = d.Decl, Default = d.Default, Collate = d.Collate, NotNull = d.NotNull, Pk = d.Pk, AutoInc = d.AutoInc }).ToList());
        var pkRows = Query($"PRAGMA {(schema == null ? "" : Q(schema) + ".")}table_info({Q(table)})", null).Rows.Where(r => (long)r[5] > 0).OrderBy(r => (long)r[5]).Select(r => (string)r[1]).ToList();
        var keep = defs.Where(d => oldNames.Contains(d.Name, StringComparer.OrdinalIgnoreCase)).Select(d => Q(d.Name)).ToList();
        string sp = schema == null ? "" : Q(schema) + ".", master = schema == null ? "main" : Q(schema);
        var idx = Query($"SELECT sql FROM {master}.sqlite_master WHERE type='index' AND tbl_name={Lex.Render(new T(K.Str, table))} AND sql IS NOT NULL", null).Rows.Select(r => (string)r[0]).ToList();
        var cons = new List<string>();
        var pkLeft = pkRows.Where(p => defs.Any(d => d.Name.Equals(p, StringComparison.OrdinalIgnoreCase))).ToList();
        if (pkLeft.Count > 1 || (pkLeft.Count == 1 && !defs.Any(d => d.Pk))) cons.Add("PRIMARY KEY (" + string.Join(", ", pkLeft.Select(Q)) + ")");
        Exec("PRAGMA legacy_alter_table=ON");
        Exec("SAVEPOINT rebuild");
        try
        {
            string tmp = "rebuild_" + Guid.NewGuid().ToString("N")[..8];
            Exec($"CREATE TABLE {sp}{Q(tmp)} ({string.Join(", ", defs.Select(Render).Concat(cons))})");
            if (keep.Count > 0) Exec($"INSERT INTO {sp}{Q(tmp)} ({string.Join(", ", keep)}) SELECT {string.Join(", ", keep)} FROM {sp}{Q(table)}");
            Exec($"DROP TABLE {sp}{Q(table)}");
            Exec($"ALTER TABLE {sp}{Q(tmp)} RENAME TO {Q(table)}");
            foreach (var ix in idx) try { Exec(schema == null ? ix : ix.Replace("INDEX ", "INDEX " + sp)); } catch (TsqlError) { }
            Exec("RELEASE rebuild");
        }
        catch { Exec("ROLLBACK TO rebuild"); Exec("RELEASE rebuild"); throw; }
        finally { Exec("PRAGMA legacy_alter_table=OFF"); colCache.Clear(); }
    }

    // ---------- EXEC / SET ----------
    Res Execute(List<T> s, Dictionary<string, object> ps)
    {
        if (s.Count > 1 && s[1].IsOp("("))
        {
            var inner = s.GetRange(2, Lex.Close(s, 1) - 2);
            var sql = string.Concat(inner.Where(t => t.K is K.Str or K.Par).Select(t => t.K == K.Str ? t.V : Conv.Str(ps.GetValueOrDefault(t.V))));
            var r = Batch(sql, ps); return r.Count > 0 ? r[^1] : Done();
        }
        var n = Xlator.Names(s); int k = 1;
        if (k + 1 < n.Count && n[k].K == K.Par && n[k + 1].IsOp("=")) k += 2;
        string proc = n[k].V;
        var args = Lex.SplitCommas(n, k + 1, n.Count).Where(a => a.Count > 0).Select(a =>
        {
            string name = null; if (a.Count > 2 && a[0].K == K.Par && a[1].IsOp("=")) { name = a[0].V; a = a.GetRange(2, a.Count - 2); }
            object v = a.Count == 1 && a[0].K == K.Str ? a[0].V : a.Count == 1 && a[0].K == K.Par ? ps.GetValueOrDefault(a[0].V) : Scalar(a, ps);
            return (name, v);
        }).ToList();
        return Proc(proc, args);
    }

    public Res Proc(string proc, List<(string name, object value)> args)
    {
        string Arg(int i, string n) => Conv.Str(args.FirstOrDefault(a => string.Equals(a.name, n, StringComparison.OrdinalIgnoreCase)).value ?? (i < args.Count && args[i].name == null ? args[i].value : null));
        switch (proc.ToLowerInvariant())
        {
            case "sp_rename":
                {
                    string obj = Arg(0, "@objname"), nn = Arg(1, "@newname"), type = Arg(2, "@objtype")?.ToUpperInvariant();
                    var parts = Lex.Tokenize(obj).Where(t => t.IsName).Select(t => t.V).Where(p => !p.Equals("dbo", StringComparison.OrdinalIgnoreCase)).ToList();
                    if (type == "COLUMN" && parts.Count >= 2)
                    {
                        if (Columns(null, parts[^2])?.ContainsKey(parts[^1]) != true) throw new TsqlError(15248, "Either the parameter @objname is ambiguous or the claimed @objtype (COLUMN) is wrong.");
                        Exec($"ALTER TABLE {Q(parts[^2])} RENAME COLUMN {Q(parts[^1])} TO {Q(nn)}");
                    }
                    else if (type == "INDEX" && parts.Count >= 2)
                    {
                        string real = IndexName(parts[^2], parts[^1]) ?? throw new TsqlError(15248, "Either the parameter @objname is ambiguous or the claimed @objtype (INDEX) is wrong.");
                        string sql = (string)Query($"SELECT sql FROM sqlite_master WHERE name={Lex.Render(new T(K.Str, real))}", null).Rows[0][0];
                        Exec("DROP INDEX " + Q(real));
                        int on = sql.IndexOf(" ON ", StringComparison.OrdinalIgnoreCase);
                        Exec((sql.StartsWith("CREATE UNIQUE") ? "CREATE UNIQUE INDEX " : "CREATE INDEX ") + Q(nn) + sql[on..]);
                    }
                    else
                    {
                        if (Columns(null, parts[^1]) == null) throw new TsqlError(15248, "Either the parameter @objname is ambiguous or the claimed @objtype (OBJECT) is wrong.");
                        Exec($"ALTER TABLE {Q(parts[^1])} RENAME TO {Q(nn)}");
                    }
                    colCache.Clear();
                    return Done();
                }
        }
        throw new TsqlError(2812, $"Could not find stored procedure '{proc}'.");
    }

    Res Set(List<T> s, Dictionary<string, object> ps)
    {
        if (s.Count > 2 && s[1].K == K.Par)
        {
            int eq = s.FindIndex(t => t.IsOp("="));
            ps[s[1].V] = Scalar(s.GetRange(eq + 1, s.Count - eq - 1), ps);
            return Done();
        }
        string opt = W(s, 1), val = s.Count > 2 ? s[2].V.ToLowerInvariant() : "";
        if (opt == "NOCOUNT") NoCount = val == "on";
        else if (opt == "FMTONLY") FmtOnly = val == "on";
        else if (opt == "DATEFORMAT") DateFormat = val;
        else if (opt == "LANGUAGE") DateFormat = val is "deutsch" or "german" or "français" or "french" or "italiano" or "italian" ? "dmy" : "mdy";
        return Done();
    }
}
