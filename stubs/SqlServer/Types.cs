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

    public static readonly (int id, string name)[] SysTypes = {
        (34,"image"),(35,"text"),(36,"uniqueidentifier"),(40,"date"),(41,"time"),(42,"datetime2"),(43,"datetimeoffset"),(48,"tinyint"),(52,"smallint"),
        (56,"int"),(58,"smalldatetime"),(59,"real"),(60,"money"),(61,"datetime"),(62,"float"),(98,"sql_variant"),(99,"ntext"),(104,"bit"),(106,"decimal"),
        (108,"numeric"),(122,"smallmoney"),(127,"bigint"),(165,"varbinary"),(167,"varchar"),(173,"binary"),(175,"char"),(189,"timestamp"),(231,"nvarchar"),
        (239,"nchar"),(241,"xml"),(231,"sysname") };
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

    // value for SQLite of a CAST to decl
    public static object To(object v, string decl, string fmt)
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
            DateTime? dt = v is string s ? ToDate(s, fmt) : ToDate(v);
            if (dt == null) throw new Exception("Conversion failed when converting date and/or time from character string.");
            var r = dt.Value; if (n == "date") r = r.Date;
            return Canon(r);
        }
        if (Types.IsBinary(decl)) return v is byte[] ? v : Encoding.Latin1.GetBytes(Str(v));
        string str = Str(v);
        if (len > 0 && str.Length > len) str = str[..len];
        return str;
    }
}

static class Funcs
{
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

    public static void Register(SqliteConnection c, Db db)
    {
        void F(string name, Func<object[], object> f) => c.CreateFunction(name, (object[] a) => { var r = f(a); return r ?? DBNull.Value; }, true);
        c.CreateCollation("SQLCI", Collate);
        c.CreateFunction("like", (object p, object v) => Null(p) || Null(v) ? (object)DBNull.Value : Like(Conv.Str(p), Conv.Str(v), '\0') ? 1L : 0L, true);
        c.CreateFunction("like", (object p, object v, object e) => Null(p) || Null(v) ? (object)DBNull.Value : Like(Conv.Str(p), Conv.Str(v), Conv.Str(e) is { Length: > 0 } es ? es[0] : '\0') ? 1L : 0L, true);
        F("tsql_right", a => Null(a[0]) || Null(a[1]) ? null : Conv.Str(a[0]) is var s && I(a[1]) is var n && n < s.Length ? s[(s.Length - Math.Max(0, n))..] : Conv.Str(a[0]));
        F("tsql_objname", a => Null(a[0]) ? null : Conv.Str(a[0]).Split('.').Last().Trim('[', ']', '"', ' '));
        F("tsql_cast", a => Conv.To(a[0], Conv.Str(a[1]), db.DateFormat));
        F("tsql_typeid", a => (long)Types.TypeId(Conv.Str(a[0])));
    }
}
