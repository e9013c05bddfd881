// Stand-in for SQL Server, used only for running and testing gecko here.
// Declared SQL Server types, value conversions and the T-SQL functions registered in SQLite.
using System.Collections.Concurrent;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

enum TT { Int, SmallInt, TinyInt, BigInt, Real, Float, Bit, DateTime, SmallDateTime, Date, Decimal, Money, NVarChar, VarBinary }

sealed class Col
{
    public string Name; public TT T; public int Len; public byte Prec, Scale; // Len: chars / bytes, -1 = max
}

static class Types
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    public static (string name, int[] args) Parse(string decl)
    {
        decl = (decl ?? "").Trim().ToLowerInvariant();
        int p = decl.IndexOf('(');
        string name = (p < 0 ? decl : decl[..p]).Trim();
        var args = Array.Empty<int>();
        if (p >= 0)
        {
            int q = decl.IndexOf(')', p);
            args = decl[(p + 1)..(q < 0 ? decl.Length : q)].Split(',').Select(a => int.TryParse(a.Trim(), out var v) ? v : (a.Trim() == "max" ? -1 : 0)).ToArray();
        }
        if (name.StartsWith("national ")) name = "n" + name[9..];
        name = name.Replace(" varying", "var").Replace("character", "char").Replace("double precision", "float");
        return (name, args);
    }

    public static bool IsText(string d) => Parse(d).name is "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname" or "uniqueidentifier" or "xml" or "clob" or "time";
    public static bool IsBinary(string d) => Parse(d).name is "binary" or "varbinary" or "image" or "blob" or "timestamp" or "rowversion";
    public static bool IsDate(string d) => Parse(d).name is "datetime" or "smalldatetime" or "date" or "datetime2" or "datetimeoffset";
    public static bool IsNumber(string d) => Parse(d).name is "int" or "integer" or "smallint" or "tinyint" or "bigint" or "real" or "float" or "decimal" or "numeric" or "money" or "smallmoney" or "bit";

    // declared length for the length check (text/binary with n > 0)
    public static int CheckLen(string d)
    {
        var (n, a) = Parse(d);
        return (n is "char" or "varchar" or "nchar" or "nvarchar" or "binary" or "varbinary") && a.Length > 0 && a[0] > 0 ? a[0] : 0;
    }

    public static Col FromDecl(string decl)
    {
        if (string.IsNullOrWhiteSpace(decl)) return null;
        var (n, a) = Parse(decl);
        int A(int i, int def) => a.Length > i ? a[i] : def;
        switch (n)
        {
            case "int": case "integer": return new Col { T = TT.Int };
            case "smallint": return new Col { T = TT.SmallInt };
            case "tinyint": return new Col { T = TT.TinyInt };
            case "bigint": return new Col { T = TT.BigInt };
            case "real": return new Col { T = TT.Real };
            case "float": case "double": return new Col { T = A(0, 53) is > 0 and <= 24 ? TT.Real : TT.Float };
            case "bit": case "boolean": return new Col { T = TT.Bit };
            case "datetime": case "datetime2": case "datetimeoffset": return new Col { T = TT.DateTime };
            case "smalldatetime": return new Col { T = TT.SmallDateTime };
            case "date": return new Col { T = TT.Date };
            case "decimal": case "numeric": return new Col { T = TT.Decimal, Prec = (byte)Math.Clamp(A(0, 18), 1, 38), Scale = (byte)Math.Clamp(A(1, 0), 0, 38) };
            case "money": case "smallmoney": return new Col { T = TT.Money };
            case "char": case "varchar": case "nchar": case "nvarchar": case "sysname": case "varchar2":
                { int l = A(0, n == "sysname" ? 128 : 1); return new Col { T = TT.NVarChar, Len = l <= 0 || l > 4000 ? -1 : l }; }
            case "text": case "ntext": case "xml": case "clob": return new Col { T = TT.NVarChar, Len = -1 };
            case "uniqueidentifier": return new Col { T = TT.NVarChar, Len = 36 };
            case "time": return new Col { T = TT.NVarChar, Len = 16 };
            case "binary": case "varbinary": { int l = A(0, 1); return new Col { T = TT.VarBinary, Len = l <= 0 || l > 8000 ? -1 : l }; }
            case "image": case "blob": return new Col { T = TT.VarBinary, Len = -1 };
            case "timestamp": case "rowversion": return new Col { T = TT.VarBinary, Len = 8 };
        }
        return null;
    }

    // type of a computed column from its values
    public static Col Infer(List<object[]> rows, int i)
    {
        bool anyStr = false, anyDbl = false, anyBlob = false, big = false, any = false;
        foreach (var r in rows)
        {
            switch (r[i])
            {
                case null: break;
                case string: anyStr = true; any = true; break;
                case double: anyDbl = true; any = true; break;
                case byte[]: anyBlob = true; any = true; break;
                case long l: any = true; if (l < int.MinValue || l > int.MaxValue) big = true; break;
            }
        }
        if (!any) return new Col { T = TT.Int };
        if (anyBlob) return new Col { T = TT.VarBinary, Len = -1 };
        if (anyStr) return new Col { T = TT.NVarChar, Len = 4000 };
        if (anyDbl) return new Col { T = TT.Float };
        return new Col { T = big ? TT.BigInt : TT.Int };
    }

    // SQL Server catalog numbers for sys.columns / sys.types
    public static int TypeId(string decl) => Parse(decl).name switch
    {
        "image" => 34, "text" => 35, "uniqueidentifier" => 36, "date" => 40, "time" => 41, "datetime2" => 42, "datetimeoffset" => 43,
        "tinyint" => 48, "smallint" => 52, "int" or "integer" => 56, "smalldatetime" => 58, "real" => 59, "money" => 60, "datetime" => 61,
        "float" or "double" => 62, "ntext" => 99, "bit" => 104, "decimal" => 106, "numeric" => 108, "smallmoney" => 122, "bigint" => 127,
        "varbinary" or "blob" => 165, "varchar" => 167, "binary" => 173, "char" => 175, "timestamp" => 189, "nvarchar" => 231, "nchar" => 239,
        "xml" => 241, "sysname" => 231, _ => 0
    };

    public static int MaxLen(string decl)
    {
        var (n, a) = Parse(decl); int l = a.Length > 0 ? a[0] : 1;
        return n switch
        {
            "varchar" or "char" or "binary" or "varbinary" => l < 0 ? -1 : l,
            "nvarchar" or "nchar" => l < 0 ? -1 : 2 * l,
            "int" or "integer" or "real" or "smalldatetime" or "smallmoney" => 4, "smallint" => 2, "tinyint" or "bit" => 1,
            "bigint" or "float" or "datetime" or "money" => 8, "text" or "ntext" or "image" => 16, "date" => 3, "uniqueidentifier" => 16,
            "decimal" or "numeric" => 17, "sysname" => 256, _ => 0
        };
    }

    public static readonly (int id, string name, int len, int prec, int scale)[] SysTypes = {
        (34,"image",16,0,0),(35,"text",16,0,0),(36,"uniqueidentifier",16,0,0),(40,"date",3,10,0),(41,"time",5,16,7),(42,"datetime2",8,27,7),
        (43,"datetimeoffset",10,34,7),(48,"tinyint",1,3,0),(52,"smallint",2,5,0),(56,"int",4,10,0),(58,"smalldatetime",4,16,0),(59,"real",4,24,0),
        (60,"money",8,19,4),(61,"datetime",8,23,3),(62,"float",8,53,0),(98,"sql_variant",8016,0,0),(99,"ntext",16,0,0),(104,"bit",1,1,0),
        (106,"decimal",17,38,38),(108,"numeric",17,38,38),(122,"smallmoney",4,10,4),(127,"bigint",8,19,0),(165,"varbinary",8000,0,0),
        (167,"varchar",8000,0,0),(173,"binary",8000,0,0),(175,"char",8000,0,0),(189,"timestamp",8,0,0),(231,"nvarchar",8000,0,0),
        (239,"nchar",8000,0,0),(241,"xml",-1,0,0),(231,"sysname",256,0,0) };
}

static class Conv
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    public static string Canon(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    static readonly string[] Iso = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm",
        "yyyy-MM-ddTHH:mm", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.FFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK", "yyyy.MM.dd", "yyyy.MM.dd HH:mm:ss",
        "d.M.yyyy", "d.M.yyyy H:mm", "d.M.yyyy H:mm:ss", "d.M.yyyy H:mm:ss.FFF", "d.M.yy", "HH:mm:ss", "HH:mm" };
    static readonly string[] Mdy = { "M/d/yyyy", "M/d/yyyy H:mm", "M/d/yyyy H:mm:ss", "M/d/yyyy H:mm:ss.FFF", "M-d-yyyy", "M-d-yyyy H:mm:ss", "M/d/yy" };
    static readonly string[] Dmy = { "d/M/yyyy", "d/M/yyyy H:mm", "d/M/yyyy H:mm:ss", "d/M/yyyy H:mm:ss.FFF", "d-M-yyyy", "d-M-yyyy H:mm:ss", "d/M/yy" };

    public static bool TryDate(string s, string dateFormat, out DateTime d)
    {
        d = default;
        if (string.IsNullOrWhiteSpace(s)) return false;
        s = s.Trim();
        if (DateTime.TryParseExact(s, Iso, Inv, DateTimeStyles.AllowWhiteSpaces, out d)) { if (s.Length <= 8 && s.Contains(':')) d = new DateTime(1900, 1, 1) + d.TimeOfDay; return true; }
        var f = dateFormat is "dmy" or "ydm" or "dym" ? Dmy : Mdy;
        if (DateTime.TryParseExact(s, f, Inv, DateTimeStyles.AllowWhiteSpaces, out d)) return true;
        return DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out d);
    }

    public static DateTime? ToDate(object v, string fmt = "dmy")
    {
        switch (v)
        {
            case null: case DBNull: return null;
            case string s: return TryDate(s, fmt, out var d) ? d : null;
            case long l: return new DateTime(1900, 1, 1).AddDays(l);
            case double x: return new DateTime(1900, 1, 1).AddDays(x);
        }
        return null;
    }

    public static string Str(object v) => v switch
    {
        null or DBNull => null,
        string s => s,
        double d => d.ToString("R", Inv),
        long l => l.ToString(Inv),
        byte[] b => Encoding.UTF8.GetString(b),
        _ => Convert.ToString(v, Inv)
    };

    public static double? Dbl(object v)
    {
        switch (v)
        {
            case null: case DBNull: return null;
            case long l: return l;
            case double d: return d;
            case string s:
                s = s.Trim();
                if (double.TryParse(s, NumberStyles.Float, Inv, out var x)) return x;
                if (s.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1;
                if (s.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0;
                return null;
        }
        return null;
    }

    public static long? Lng(object v)
    {
        if (v is long l) return l;
        var d = Dbl(v);
        return d.HasValue ? (long)Math.Truncate(d.Value) : null;
    }

    // value for SQLite of a CAST/CONVERT to decl
    public static object To(object v, string decl, int style, string fmt)
    {
        if (v is null or DBNull) return null;
        var (n, a) = Types.Parse(decl);
        int len = a.Length > 0 ? a[0] : (n is "char" or "varchar" or "nchar" or "nvarchar" ? 30 : -1);
        if (Types.IsNumber(decl))
        {
            var d = v is string ? Dbl(v) : Dbl(v);
            if (d == null) throw new Exception($"Conversion failed when converting the value '{Str(v)}' to data type {n}.");
            return n switch
            {
                "real" or "float" => d.Value,
                "decimal" or "numeric" => Math.Round(d.Value, a.Length > 1 ? a[1] : 0, MidpointRounding.AwayFromZero),
                "money" or "smallmoney" => Math.Round(d.Value, 4),
                "bit" => d.Value != 0 ? 1L : 0L,
                _ => (object)(long)Math.Truncate(d.Value)
            };
        }
        if (Types.IsDate(decl))
        {
            DateTime? dt = null;
            if (v is string s)
            {
                string[] f = style switch { 104 or 4 => new[] { "d.M.yyyy", "d.M.yyyy H:mm:ss", "d.M.yy" }, 103 or 3 => new[] { "d/M/yyyy", "d/M/yyyy H:mm:ss", "d/M/yy" }, 101 or 1 => new[] { "M/d/yyyy", "M/d/yy" }, 112 => new[] { "yyyyMMdd" }, 102 => new[] { "yyyy.MM.dd" }, _ => null };
                if (f != null && DateTime.TryParseExact(s.Trim(), f, Inv, DateTimeStyles.AllowWhiteSpaces, out var x)) dt = x;
                else dt = ToDate(s, fmt);
            }
            else dt = ToDate(v);
            if (dt == null) throw new Exception("Conversion failed when converting date and/or time from character string.");
            var r = dt.Value; if (n == "date") r = r.Date;
            return Canon(r);
        }
        if (Types.IsBinary(decl)) return v is byte[] ? v : Encoding.Latin1.GetBytes(Str(v));
        string str;
        if (v is string sv && style > 0 && sv.Length >= 19 && sv[4] == '-' && sv[10] == ' ' && DateTime.TryParseExact(sv, "yyyy-MM-dd HH:mm:ss.fff", Inv, DateTimeStyles.None, out var dd))
            str = dd.ToString(style switch
            {
                104 => "dd.MM.yyyy", 4 => "dd.MM.yy", 103 => "dd/MM/yyyy", 3 => "dd/MM/yy", 101 => "MM/dd/yyyy", 1 => "MM/dd/yy", 102 => "yyyy.MM.dd",
                112 => "yyyyMMdd", 108 or 8 or 24 => "HH:mm:ss", 120 or 20 => "yyyy-MM-dd HH:mm:ss", 23 => "yyyy-MM-dd", 126 => "yyyy-MM-ddTHH:mm:ss.fff",
                _ => "yyyy-MM-dd HH:mm:ss.fff"
            }, Inv);
        else str = Str(v);
        if (len > 0 && str.Length > len) str = str[..len];
        return str;
    }
}

static class Funcs
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    public static readonly CompareInfo CI = CultureInfo.InvariantCulture.CompareInfo;
    const CompareOptions CiOpt = CompareOptions.IgnoreCase | CompareOptions.IgnoreKanaType | CompareOptions.IgnoreWidth;

    public static int Collate(string a, string b) => CI.Compare(a.TrimEnd(' '), b.TrimEnd(' '), CiOpt);

    static readonly ConcurrentDictionary<(string, char), Regex> LikeCache = new();
    public static bool Like(string pattern, string value, char esc)
    {
        var re = LikeCache.GetOrAdd((pattern, esc), k =>
        {
            var sb = new StringBuilder("^"); string p = k.Item1;
            for (int i = 0; i < p.Length; i++)
            {
                char c = p[i];
                if (c == k.Item2 && i + 1 < p.Length) { sb.Append(Regex.Escape(p[++i].ToString())); continue; }
                if (c == '%') sb.Append(".*");
                else if (c == '_') sb.Append('.');
                else if (c == '[')
                {
                    int e = p.IndexOf(']', i + 1);
                    if (e < 0) { sb.Append("\\["); continue; }
                    string set = p[(i + 1)..e]; bool neg = set.StartsWith('^'); if (neg) set = set[1..];
                    sb.Append('[').Append(neg ? "^" : "").Append(set.Replace("\\", "\\\\").Replace("[", "\\[")).Append(']');
                    i = e;
                }
                else sb.Append(Regex.Escape(c.ToString()));
            }
            return new Regex(sb.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.CultureInvariant | RegexOptions.Singleline);
        });
        return re.IsMatch(value);
    }

    static bool Null(object o) => o is null or DBNull;
    static int I(object o) => (int)(Conv.Lng(o) ?? 0);

    static int Part(string p, DateTime d) => p.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => d.Year, "quarter" or "qq" or "q" => (d.Month + 2) / 3, "month" or "mm" or "m" => d.Month,
        "dayofyear" or "dy" or "y" => d.DayOfYear, "day" or "dd" or "d" => d.Day, "week" or "wk" or "ww" => Inv.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday),
        "weekday" or "dw" or "w" => (int)d.DayOfWeek + 1, "hour" or "hh" => d.Hour, "minute" or "mi" or "n" => d.Minute,
        "second" or "ss" or "s" => d.Second, "millisecond" or "ms" => d.Millisecond,
        "iso_week" or "isowk" or "isoww" => ISOWeek.GetWeekOfYear(d), _ => throw new Exception($"'{p}' is not a recognized datepart option.")
    };

    static DateTime Add(string p, long n, DateTime d) => p.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => d.AddYears((int)n), "quarter" or "qq" or "q" => d.AddMonths(3 * (int)n), "month" or "mm" or "m" => d.AddMonths((int)n),
        "day" or "dd" or "d" or "dayofyear" or "dy" or "y" or "weekday" or "dw" or "w" => d.AddDays(n), "week" or "wk" or "ww" => d.AddDays(7 * n),
        "hour" or "hh" => d.AddHours(n), "minute" or "mi" or "n" => d.AddMinutes(n), "second" or "ss" or "s" => d.AddSeconds(n),
        "millisecond" or "ms" => d.AddMilliseconds(n), _ => throw new Exception($"'{p}' is not a recognized dateadd option.")
    };

    static long Diff(string p, DateTime a, DateTime b) => p.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => b.Year - a.Year, "quarter" or "qq" or "q" => (b.Year - a.Year) * 4 + (b.Month - 1) / 3 - (a.Month - 1) / 3,
        "month" or "mm" or "m" => (b.Year - a.Year) * 12 + b.Month - a.Month,
        "day" or "dd" or "d" or "dayofyear" or "dy" or "y" => (long)(b.Date - a.Date).TotalDays,
        "week" or "wk" or "ww" => ((long)(b.Date - a.Date).TotalDays + (int)a.DayOfWeek) / 7 - (0),
        "hour" or "hh" => (long)(new DateTime(b.Year, b.Month, b.Day, b.Hour, 0, 0) - new DateTime(a.Year, a.Month, a.Day, a.Hour, 0, 0)).TotalHours,
        "minute" or "mi" or "n" => (long)(b.AddSeconds(-b.Second).AddMilliseconds(-b.Millisecond) - a.AddSeconds(-a.Second).AddMilliseconds(-a.Millisecond)).TotalMinutes,
        "second" or "ss" or "s" => (long)(b.AddMilliseconds(-b.Millisecond) - a.AddMilliseconds(-a.Millisecond)).TotalSeconds,
        "millisecond" or "ms" => (long)(b - a).TotalMilliseconds, _ => throw new Exception($"'{p}' is not a recognized datediff option.")
    };

    public static void Register(SqliteConnection c, Db db)
    {
        void F(string name, Func<object[], object> f, bool det = true) => c.CreateFunction(name, (object[] a) => { var r = f(a); return r ?? DBNull.Value; }, det);
        c.CreateCollation("SQLCI", Collate);
        c.CreateFunction("like", (object p, object v) => Null(p) || Null(v) ? (object)DBNull.Value : Like(Conv.Str(p), Conv.Str(v), '\0') ? 1L : 0L, true);
        c.CreateFunction("like", (object p, object v, object e) => Null(p) || Null(v) ? (object)DBNull.Value : Like(Conv.Str(p), Conv.Str(v), Conv.Str(e) is { Length: > 0 } es ? es[0] : '\0') ? 1L : 0L, true);
        F("tsql_left", a => Null(a[0]) || Null(a[1]) ? null : Conv.Str(a[0]) is var s && I(a[1]) is var n && n < s.Length ? s[..Math.Max(0, n)] : Conv.Str(a[0]));
        F("tsql_right", a => Null(a[0]) || Null(a[1]) ? null : Conv.Str(a[0]) is var s && I(a[1]) is var n && n < s.Length ? s[(s.Length - Math.Max(0, n))..] : Conv.Str(a[0]));
        F("tsql_len", a => Null(a[0]) ? null : (long)Conv.Str(a[0]).TrimEnd(' ').Length);
        F("tsql_datalength", a => Null(a[0]) ? null : a[0] is byte[] b ? b.Length : (long)Encoding.Latin1.GetByteCount(Conv.Str(a[0])));
        F("tsql_getdate", a => Conv.Canon(DateTime.Now), false);
        F("tsql_getutcdate", a => Conv.Canon(DateTime.UtcNow), false);
        F("tsql_newid", a => Guid.NewGuid().ToString().ToUpperInvariant(), false);
        F("tsql_charindex", a =>
        {
            if (Null(a[0]) || Null(a[1])) return null;
            string f = Conv.Str(a[0]), s = Conv.Str(a[1]); int st = a.Length > 2 ? Math.Max(1, I(a[2])) : 1;
            if (st > s.Length) return 0L;
            return (long)(CI.IndexOf(s, f, st - 1, CiOpt) + 1);
        });
        F("tsql_year", a => Conv.ToDate(a[0], db.DateFormat)?.Year);
        F("tsql_month", a => Conv.ToDate(a[0], db.DateFormat)?.Month);
        F("tsql_day", a => Conv.ToDate(a[0], db.DateFormat)?.Day);
        F("tsql_datepart", a => Conv.ToDate(a[1], db.DateFormat) is DateTime d ? Part(Conv.Str(a[0]), d) : null);
        F("tsql_dateadd", a => Null(a[1]) ? null : Conv.ToDate(a[2], db.DateFormat) is DateTime d ? Conv.Canon(Add(Conv.Str(a[0]), Conv.Lng(a[1]) ?? 0, d)) : null);
        F("tsql_datediff", a => Conv.ToDate(a[1], db.DateFormat) is DateTime x && Conv.ToDate(a[2], db.DateFormat) is DateTime y ? Diff(Conv.Str(a[0]), x, y) : null);
        F("tsql_isnumeric", a => a[0] is long or double || (a[0] is string s && double.TryParse(s.Trim(), NumberStyles.Float | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol, Inv, out _)) ? 1L : 0L);
        F("tsql_isdate", a => a[0] is string s && Conv.TryDate(s, db.DateFormat, out _) ? 1L : 0L);
        F("tsql_round", a =>
        {
            if (Null(a[0])) return null;
            int n = a.Length > 1 ? I(a[1]) : 0; bool trunc = a.Length > 2 && I(a[2]) != 0;
            if (a[0] is long l && n >= 0) return l;
            double d = Conv.Dbl(a[0]) ?? 0, m = Math.Pow(10, n);
            double r = trunc ? Math.Truncate(d * m) / m : Math.Round(d * m, MidpointRounding.AwayFromZero) / m;
            return a[0] is long ? (object)(long)r : r;
        });
        F("tsql_concat", a => string.Concat(a.Select(x => Null(x) ? "" : Conv.Str(x))));
        F("tsql_db_name", a => db.Catalog);
        F("tsql_user", a => "dbo");
        F("tsql_version", a => "Microsoft SQL Server 2016 (stand-in on SQLite " + SQLitePCL.raw.sqlite3_libversion().utf8_to_string() + ")");
        F("tsql_trancount", a => (long)db.TranCount, false);
        F("tsql_objname", a => Null(a[0]) ? null : Conv.Str(a[0]).Split('.').Last().Trim('[', ']', '"', ' '));
        F("tsql_cast", a => Conv.To(a[0], Conv.Str(a[1]), 0, db.DateFormat));
        F("tsql_convert", a => Conv.To(a[1], Conv.Str(a[0]), a.Length > 2 ? I(a[2]) : 0, db.DateFormat));
        F("tsql_typeid", a => (long)Types.TypeId(Conv.Str(a[0])));
        F("tsql_typename", a => Types.Parse(Conv.Str(a[0])).name);
        F("tsql_maxlen", a => (long)Types.MaxLen(Conv.Str(a[0])));
        F("tsql_prec", a => { var (n, x) = Types.Parse(Conv.Str(a[0])); return n is "decimal" or "numeric" ? (x.Length > 0 ? x[0] : 18) : (long)(Types.SysTypes.FirstOrDefault(t => t.name == n).prec); });
        F("tsql_scale", a => { var (n, x) = Types.Parse(Conv.Str(a[0])); return n is "decimal" or "numeric" ? (x.Length > 1 ? x[1] : 0) : (long)(Types.SysTypes.FirstOrDefault(t => t.name == n).scale); });
    }
}
