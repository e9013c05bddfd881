// Stand-in for SQL Server, used only for running and testing gecko here.
// Declared SQL Server types, value conversions and the T-SQL functions registered in SQLite.
using System.Collections.Concurrent;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

/// <summary>
/// Parses declared SQL Server types into Col, converts values for CAST, and registers an SQLCI
/// collation plus like and tsql_* functions on a SQLite connection.
/// </summary>
enum TT { Int, SmallInt, BigInt, Real, Float, DateTime, Decimal, NVarChar, VarBinary }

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
            args = decl[(p + 1)..(q < 0 ? decl.Length : q)].Split(',').Select(a => int.TryParse(a.Trim(), out var v) ? v : 0).ToArray();
        }
        return (name, args);
    }

    public static bool IsText(string d) => Parse(d).name is "varchar" or "nvarchar";
    public static bool IsDate(string d) => Parse(d).name is "datetime";
    public static bool IsNumber(string d) => Parse(d).name is "int" or "smallint" or "bigint" or "real" or "float" or "decimal";

    // declared length for the length check (text with n > 0)
    public static int CheckLen(string d)
    {
        var (n, a) = Parse(d);
        return IsText(n) && a.Length > 0 && a[0] > 0 ? a[0] : 0;
    }

    public static Col FromDecl(string decl)
    {
        if (string.IsNullOrWhiteSpace(decl)) return null;
        var (n, a) = Parse(decl);
        int A(int i, int def) => a.Length > i ? a[i] : def;
        switch (n)
        {
            case "int": return new Col { T = TT.Int };
            case "smallint": return new Col { T = TT.SmallInt };
            case "bigint": return new Col { T = TT.BigInt };
            case "real": return new Col { T = TT.Real };
            case "float": return new Col { T = TT.Float };
            case "datetime": return new Col { T = TT.DateTime };
            case "decimal": return new Col { T = TT.Decimal, Prec = (byte)Math.Clamp(A(0, 18), 1, 38), Scale = (byte)Math.Clamp(A(1, 0), 0, 38) };
            // Here a varchar(n) above 4000, or with a length of zero or less, becomes max (-1).
            // SQL Server keeps varchar up to 8000 as a fixed length and rejects a length of zero.
            case "varchar": case "nvarchar": { int l = A(0, 1); return new Col { T = TT.NVarChar, Len = l <= 0 || l > 4000 ? -1 : l }; }
            case "varbinary": case "image": return new Col { T = TT.VarBinary, Len = -1 };
        }
        return null;
    }

    // type of a computed column from its values
    public static Col Infer(List<object[]> rows, int i)
    {
        bool anyStr = rows.Any(r => r[i] is string), anyDbl = rows.Any(r => r[i] is double);
        if (anyStr) return new Col { T = TT.NVarChar, Len = 4000 };
        if (anyDbl) return new Col { T = TT.Float };
        return new Col { T = TT.Int };
    }

    // SQL Server catalog numbers for sys.columns / sys.types: the types DataLayer asks for (image; smallint, int, real, float)
    public static readonly (int id, string name)[] SysTypes = { (34, "image"), (52, "smallint"), (56, "int"), (59, "real"), (62, "float") };
    /// <summary>
    /// A type not listed in SysTypes gives 0 here, while SQL Server has an id for every type, such
    /// as 231 for nvarchar.
    /// </summary>
    public static int TypeId(string decl) => SysTypes.FirstOrDefault(t => t.name == Parse(decl).name).id;
}

static class Conv
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    public static string Canon(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    // stored form (and CAST ... AS DATETIME), Nest.vb's yyyy-MM-ddT00:00:00.000, { d 'yyyy-MM-dd' }, dd.MM.yyyy
    static readonly string[] Iso = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd", "d.M.yyyy" };

    public static bool TryDate(string s, out DateTime d) => DateTime.TryParseExact(s, Iso, Inv, DateTimeStyles.AllowWhiteSpaces, out d);

    public static DateTime? ToDate(object v) => v is string s && TryDate(s, out var d) ? d : null;

    public static string Str(object v) => v switch
    {
        null or DBNull => null,
        string s => s,
        double d => d.ToString("R", Inv),
        long l => l.ToString(Inv),
        _ => Convert.ToString(v, Inv)
    };

    public static double? Dbl(object v)
    {
        switch (v)
        {
            case null: case DBNull: return null;
            case long l: return l;
            case double d: return d;
            case string s: return double.TryParse(s.Trim(), NumberStyles.Float, Inv, out var x) ? x : null;
        }
        return null;
    }

    public static long? Lng(object v)
    {
        if (v is long l) return l;
        var d = Dbl(v);
        return d.HasValue ? (long)Math.Truncate(d.Value) : null;
    }

    // value for SQLite of a CAST to decl (datetime or varchar(n))
    public static object To(object v, string decl)
    {
        if (v is null or DBNull) return null;
        var a = Types.Parse(decl).args;
        int len = a.Length > 0 ? a[0] : -1;
        if (Types.IsDate(decl))
        {
            var dt = ToDate(v);
            if (dt == null) throw new Exception("Conversion failed when converting date and/or time from character string.");
            return Canon(dt.Value);
        }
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

    static readonly ConcurrentDictionary<string, Regex> LikeCache = new();
    public static bool Like(string pattern, string value)
    {
        var re = LikeCache.GetOrAdd(pattern, p =>
        {
            var sb = new StringBuilder("^");
            // Brackets are escaped here, so the [a-c] and [^a] sets that SQL Server LIKE supports
            // only match literally.
            foreach (char c in p) sb.Append(c == '%' ? ".*" : c == '_' ? "." : Regex.Escape(c.ToString()));
            return new Regex(sb.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.CultureInvariant | RegexOptions.Singleline);
        });
        return re.IsMatch(value);
    }

    static bool Null(object o) => o is null or DBNull;
    static int I(object o) => (int)(Conv.Lng(o) ?? 0);

    public static void Register(SqliteConnection c)
    {
        void F(string name, Func<object[], object> f) => c.CreateFunction(name, (object[] a) => { var r = f(a); return r ?? DBNull.Value; }, true);
        c.CreateCollation("SQLCI", Collate);
        c.CreateFunction("like", (object p, object v) => Null(p) || Null(v) ? (object)DBNull.Value : Like(Conv.Str(p), Conv.Str(v)) ? 1L : 0L, true);
        // A negative length gives an empty string here, where SQL Server RIGHT raises an error.
        F("tsql_right", a => Null(a[0]) || Null(a[1]) ? null : Conv.Str(a[0]) is var s && I(a[1]) is var n && n < s.Length ? s[(s.Length - Math.Max(0, n))..] : Conv.Str(a[0]));
        F("tsql_objname", a => Null(a[0]) ? null : Conv.Str(a[0]).Split('.').Last().Trim('[', ']', '"', ' '));
        F("tsql_cast", a => Conv.To(a[0], Conv.Str(a[1])));
        F("tsql_typeid", a => (long)Types.TypeId(Conv.Str(a[0])));
    }
}
