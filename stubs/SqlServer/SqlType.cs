// Stand-in for SQL Server: the T-SQL data types, their precedence and conversions (done in C# for
// variables and parameters; the same rules run inside PostgreSQL through tsql.sql).
using System.Globalization;
using System.Text.RegularExpressions;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServer;

public enum TK { Null, Char, VarChar, NChar, NVarChar, Text, NText, Bit, TinyInt, SmallInt, Int, BigInt, Money, Decimal, Real, Float, Date, SmallDateTime, DateTime }

public sealed record SqlType(TK Kind, int Len = 0, int Prec = 0, int Scale = 0)
{
    public static readonly SqlType Null = new(TK.Null), Int = new(TK.Int), BigInt = new(TK.BigInt), SmallInt = new(TK.SmallInt),
        TinyInt = new(TK.TinyInt), Bit = new(TK.Bit), Float = new(TK.Float), Real = new(TK.Real), DateTime = new(TK.DateTime),
        Date = new(TK.Date), Money = new(TK.Money, 0, 19, 4), NVarCharMax = new(TK.NVarChar, -1), VarChar30 = new(TK.VarChar, 30);

    /// <summary>
    /// Precision outside 1 to 38, and a scale above the precision, are clamped into range here,
    /// whereas SQL Server rejects such a decimal declaration with an error.
    /// </summary>
    public static SqlType Dec(int p, int s) => new(TK.Decimal, 0, Math.Clamp(p, 1, 38), Math.Clamp(s, 0, Math.Clamp(p, 1, 38)));
    public static SqlType VarChar(int n) => new(TK.VarChar, n);

    public bool IsString => Kind is TK.Char or TK.VarChar or TK.NChar or TK.NVarChar or TK.Text or TK.NText;
    public bool IsUnicode => Kind is TK.NChar or TK.NVarChar or TK.NText;
    public bool IsInteger => Kind is TK.Bit or TK.TinyInt or TK.SmallInt or TK.Int or TK.BigInt;
    public bool IsExact => IsInteger || Kind is TK.Decimal or TK.Money;
    public bool IsNumber => IsExact || Kind is TK.Float or TK.Real;
    public bool IsDate => Kind is TK.Date or TK.SmallDateTime or TK.DateTime;
    public bool IsNull => Kind == TK.Null;

    // Precedence: the higher kind wins an implicit conversion (enum order follows T-SQL's list).
    public static SqlType Higher(SqlType a, SqlType b) => a.Kind >= b.Kind ? a : b;

    /// <summary>Precision and scale of an exact number, as T-SQL's decimal arithmetic sees it.</summary>
    public (int p, int s) PS => Kind switch
    {
        TK.Bit => (1, 0), TK.TinyInt => (3, 0), TK.SmallInt => (5, 0), TK.Int => (10, 0), TK.BigInt => (19, 0),
        TK.Money => (19, 4), TK.Decimal => (Prec, Scale), _ => (38, 10)
    };

    public string Pg => Kind switch
    {
        TK.Bit or TK.TinyInt or TK.SmallInt => "smallint",
        TK.Int or TK.Null => "integer",
        TK.BigInt => "bigint",
        TK.Decimal => $"numeric({Prec},{Scale})",
        TK.Money => "numeric(19,4)",
        TK.Float => "double precision",
        TK.Real => "real",
        TK.DateTime or TK.SmallDateTime => "timestamp(3)",
        TK.Date => "date",
        TK.Char or TK.NChar => Len > 0 ? $"char({Len})" : "text",
        TK.VarChar or TK.NVarChar => Len > 0 ? $"varchar({Len})" : "text",
        _ => "text"
    };

    /// <summary>The type of a value in expressions (no length limit), for casts of parameters.</summary>
    public string PgValue => IsString ? "text" : Kind == TK.Decimal ? "numeric" : Pg;

    public override string ToString() => Kind switch
    {
        TK.Decimal => $"decimal({Prec},{Scale})",
        TK.Char or TK.VarChar or TK.NChar or TK.NVarChar => $"{Kind.ToString().ToLowerInvariant()}({(Len < 0 ? "max" : Len.ToString())})",
        _ => Kind.ToString().ToLowerInvariant()
    };

    public static SqlType FromName(string name, IList<int> args)
    {
        int a0 = args.Count > 0 ? args[0] : -2, a1 = args.Count > 1 ? args[1] : 0;
        switch (name.ToLowerInvariant())
        {
            case "int": case "integer": return Int;
            case "bigint": return BigInt;
            case "smallint": return SmallInt;
            case "tinyint": return TinyInt;
            case "bit": return Bit;
            case "decimal": case "numeric": case "dec": return Dec(a0 == -2 ? 18 : a0, a1);
            // smallmoney becomes money with precision 19 and scale 4 in this stub, so its narrower
            // range is never checked; in SQL Server, smallmoney is a separate type of precision
            // 10.
            case "money": case "smallmoney": return Money;
            case "float": return a0 is > 0 and <= 24 ? Real : Float;
            case "real": return Real;
            // datetime2 and datetimeoffset collapse to datetime here, which drops their extra
            // fractional precision and the time-zone offset that SQL Server keeps for
            // datetimeoffset.
            case "datetime": case "datetime2": case "datetimeoffset": return DateTime;
            case "smalldatetime": return new SqlType(TK.SmallDateTime);
            case "date": return Date;
            case "char": case "character": return new SqlType(TK.Char, a0 == -2 ? 1 : a0);
            case "varchar": return new SqlType(TK.VarChar, a0 == -2 ? 1 : a0);
            case "nchar": return new SqlType(TK.NChar, a0 == -2 ? 1 : a0);
            case "nvarchar": case "sysname": return new SqlType(TK.NVarChar, a0 == -2 ? (name == "sysname" ? 128 : 1) : a0);
            case "text": return new SqlType(TK.Text, -1);
            // xml is treated as ntext in this stub, while SQL Server has a distinct xml type with
            // its own conversion rules.
            case "ntext": case "xml": return new SqlType(TK.NText, -1);
            // time becomes varchar(16) here, and the next line makes uniqueidentifier varchar(36);
            // SQL Server has distinct time and uniqueidentifier types with their own conversions
            // and ordering.
            case "time": return new SqlType(TK.VarChar, 16);
            case "uniqueidentifier": return new SqlType(TK.VarChar, 36);
            default: throw new SqlError(2715, $"Column, parameter, or variable: Cannot find data type {name}.");
        }
    }

    public static SqlType From(DataTypeReference dt, bool castContext = false)
    {
        var name = dt.Name.BaseIdentifier.Value;
        var args = new List<int>();
        if (dt is ParameterizedDataTypeReference p)
            foreach (var l in p.Parameters) args.Add(l is MaxLiteral ? -1 : int.Parse(l.Value, CultureInfo.InvariantCulture));
        // CAST(x AS VARCHAR) without a length means 30 characters.
        if (castContext && args.Count == 0 && name.ToLowerInvariant() is "varchar" or "nvarchar" or "char" or "nchar") args.Add(30);
        return FromName(name, args);
    }

    public static SqlType Parse(string text)
    {
        var m = Regex.Match(text.Trim(), @"^\[?(\w+)\]?\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?$");
        if (!m.Success) throw new SqlError(2715, $"Cannot find data type {text}.");
        var args = new List<int>();
        if (m.Groups[2].Success) args.Add(m.Groups[2].Value.Equals("max", StringComparison.OrdinalIgnoreCase) ? -1 : int.Parse(m.Groups[2].Value));
        if (m.Groups[3].Success) args.Add(int.Parse(m.Groups[3].Value));
        return FromName(m.Groups[1].Value, args);
    }
}

/// <summary>A SQL Server error: number, message, severity.</summary>
public sealed class SqlError(int number, string message, byte severity = 16) : Exception(message)
{
    public int Number { get; } = number;
    public byte Severity { get; } = severity;
    public int Line { get; set; } = 1;
}

/// <summary>T-SQL conversion rules for values held by the stand-in (variables, parameters, fetched rows).</summary>
public static class Conv
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    public static readonly string[] MonthsEs = ["Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"];
    static readonly string[] MonShort = ["jan", "feb", "mar", "apr", "may", "jun", "jul", "aug", "sep", "oct", "nov", "dec"];
    static readonly string[] MonShortEs = ["ene", "feb", "mar", "abr", "may", "jun", "jul", "ago", "sep", "oct", "nov", "dic"];

    public static bool IsNull(object v) => v == null || v is DBNull;

    public static object To(object v, SqlType t)
    {
        if (IsNull(v)) return DBNull.Value;
        switch (t.Kind)
        {
            case TK.Null: return v;
            case TK.Bit: return v is bool b ? b : v is string s0 ? ParseBit(s0) : ToDecimal(v) != 0m;
            case TK.TinyInt: return checked((byte)ToInteger(v));
            case TK.SmallInt: return checked((short)ToInteger(v));
            case TK.Int: return checked((int)ToInteger(v));
            case TK.BigInt: return ToInteger(v);
            case TK.Decimal: case TK.Money:
                {
                    var d = Math.Round(ToDecimal(v), t.Kind == TK.Money ? 4 : t.Scale, MidpointRounding.AwayFromZero);
                    var (p, sc) = t.PS;
                    if (Math.Abs(d) >= Pow10(p - sc)) throw new SqlError(8115, $"Arithmetic overflow error converting {TypeName(v)} to data type numeric.");
                    return SetScale(d, sc);
                }
            case TK.Float: return v is string sf ? double.Parse(sf.Trim(), Inv) : Convert.ToDouble(v is bool bf ? (bf ? 1 : 0) : v, Inv);
            case TK.Real: return v is string sr ? float.Parse(sr.Trim(), Inv) : Convert.ToSingle(v is bool br ? (br ? 1 : 0) : v, Inv);
            // Both kinds keep the value exactly as given, down to the millisecond, whereas SQL
            // Server rounds datetime to steps of 1/300 second and smalldatetime to the nearest
            // minute.
            case TK.DateTime: case TK.SmallDateTime: return ToDateTime(v);
            case TK.Date: return ToDateTime(v).Date;
            default:
                {
                    var s = ToText(v);
                    if (t.Len > 0 && s.Length > t.Len) s = s[..t.Len];
                    if (t.Kind is TK.Char or TK.NChar && t.Len > 0) s = s.PadRight(t.Len);
                    return s;
                }
        }
    }

    static bool ParseBit(string s)
    {
        s = s.Trim();
        if (s.Equals("true", StringComparison.OrdinalIgnoreCase)) return true;
        if (s.Equals("false", StringComparison.OrdinalIgnoreCase)) return false;
        return decimal.Parse(s, NumberStyles.Float, Inv) != 0m;
    }

    static string TypeName(object v) => v is string ? "varchar" : v is decimal ? "numeric" : "int";
    static decimal Pow10(int n) { decimal r = 1; for (int i = 0; i < n && i < 28; i++) r *= 10; return n > 28 ? decimal.MaxValue : r; }

    public static decimal SetScale(decimal d, int scale)
    {
        d = Math.Round(d, scale, MidpointRounding.AwayFromZero);
        var bits = decimal.GetBits(d);
        int cur = (bits[3] >> 16) & 0xFF;
        if (cur < scale)
        {
            try { d = decimal.Parse(d.ToString(Inv) + (cur == 0 ? "." : "") + new string('0', scale - cur), NumberStyles.Float, Inv); } catch (OverflowException) { }
        }
        return d;
    }

    /// <summary>
    /// A DateTime becomes whole days since 1900-01-01 by truncation here, whereas SQL Server rounds
    /// when it casts datetime to int, so a time at or after noon gives the next day.
    /// </summary>
    public static long ToInteger(object v) => v switch
    {
        bool b => b ? 1 : 0,
        string s => ParseInteger(s),
        decimal d => (long)decimal.Truncate(d),
        double f => (long)Math.Truncate(f),
        float f => (long)Math.Truncate(f),
        DateTime dt => (long)(dt - new DateTime(1900, 1, 1)).TotalDays,
        _ => Convert.ToInt64(v, Inv)
    };

    static long ParseInteger(string s)
    {
        s = s.Trim();
        if (s.Length == 0) return 0;
        if (long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, out var r)) return r;
        throw new SqlError(245, $"Conversion failed when converting the varchar value '{s}' to data type int.");
    }

    public static decimal ToDecimal(object v)
    {
        switch (v)
        {
            case bool b: return b ? 1 : 0;
            case decimal d: return d;
            case string s:
                var t = s.Trim();
                if (Regex.IsMatch(t, @"^[+-]?(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?$") && decimal.TryParse(t, NumberStyles.Float, Inv, out var r)) return r;
                throw new SqlError(8114, $"Error converting data type varchar to numeric.");
            case double f: return (decimal)f;
            case float f: return (decimal)f;
            case DateTime dt: return (decimal)(dt - new DateTime(1900, 1, 1)).TotalDays;
            default: return Convert.ToDecimal(v, Inv);
        }
    }

    public static DateTime ToDateTime(object v) => v switch
    {
        DateTime d => d,
        DateOnly o => o.ToDateTime(TimeOnly.MinValue),
        string s => ParseDate(s, 0),
        _ => new DateTime(1900, 1, 1).AddDays((double)ToDecimal(v))
    };

    /// <summary>Text to datetime as a Spanish (DATEFORMAT dmy) session reads it; style 101 reads m/d/y.</summary>
    public static DateTime ParseDate(string s, int style)
    {
        var t = s.Trim();
        if (t.Length == 0) return new DateTime(1900, 1, 1);
        var fail = new SqlError(241, "Conversion failed when converting date and/or time from character string.");
        Match m;
        int y, mo, d;
        string rest;
        if ((m = Regex.Match(t, @"^(\d{1,2})[/.-](\d{1,2})[/.-](\d{2,4})(.*)$")).Success)
        {
            int a = int.Parse(m.Groups[1].Value), b = int.Parse(m.Groups[2].Value);
            (d, mo) = style is 101 or 110 ? (b, a) : (a, b);
            y = int.Parse(m.Groups[3].Value); rest = m.Groups[4].Value;
            if (y < 100) y += y < 50 ? 2000 : 1900;
        }
        else if ((m = Regex.Match(t, @"^(\d{4})[/.-](\d{1,2})[/.-](\d{1,2})(.*)$")).Success)
        { y = int.Parse(m.Groups[1].Value); mo = int.Parse(m.Groups[2].Value); d = int.Parse(m.Groups[3].Value); rest = m.Groups[4].Value; }
        else if ((m = Regex.Match(t, @"^(\d{4})(\d{2})(\d{2})(.*)$")).Success)
        { y = int.Parse(m.Groups[1].Value); mo = int.Parse(m.Groups[2].Value); d = int.Parse(m.Groups[3].Value); rest = m.Groups[4].Value; }
        else if ((m = Regex.Match(t, @"^([A-Za-z]{3})[a-z]*\s+(\d{1,2}),?\s+(\d{4})(.*)$")).Success)
        {
            var mn = m.Groups[1].Value.ToLowerInvariant();
            mo = Array.IndexOf(MonShort, mn) + 1;
            if (mo == 0) mo = Array.IndexOf(MonShortEs, mn) + 1;
            if (mo == 0) throw fail;
            d = int.Parse(m.Groups[2].Value); y = int.Parse(m.Groups[3].Value); rest = m.Groups[4].Value;
        }
        else throw fail;
        var tm = Regex.Match(rest, @"^(?:[T\s]+(\d{1,2}):(\d{2})(?::(\d{2})(?:[.,:](\d{1,7}))?)?\s*([aApP])?\.?\s*(?:[mM]\.?)?)?\s*$");
        if (!tm.Success) throw fail;
        int hh = 0, mi = 0, ss = 0; double frac = 0;
        if (tm.Groups[1].Success)
        {
            hh = int.Parse(tm.Groups[1].Value); mi = int.Parse(tm.Groups[2].Value);
            if (tm.Groups[3].Success) ss = int.Parse(tm.Groups[3].Value);
            if (tm.Groups[4].Success) frac = double.Parse("0." + tm.Groups[4].Value, Inv);
            if (tm.Groups[5].Success)
            {
                bool pm = char.ToLowerInvariant(tm.Groups[5].Value[0]) == 'p';
                if (hh == 12) hh = 0;
                if (pm) hh += 12;
            }
        }
        try { return new DateTime(y, mo, d, hh, mi, ss).AddMilliseconds(Math.Round(frac * 1000)); }
        catch (ArgumentOutOfRangeException) { throw new SqlError(242, "The conversion of a varchar data type to a datetime data type resulted in an out-of-range value."); }
    }

    public static string ToText(object v) => v switch
    {
        string s => s,
        bool b => b ? "1" : "0",
        decimal d => d.ToString(Inv),
        double f => FloatText(f),
        float f => FloatText(f),
        DateTime dt => DateText(dt, 0),
        _ => Convert.ToString(v, Inv)
    };

    static string FloatText(double f)
    {
        if (f == Math.Floor(f) && Math.Abs(f) < 1e6) return f.ToString("0", Inv);
        var s = f.ToString("G6", Inv);
        return s.Contains('E') ? f.ToString("0.#####e+000", Inv) : s;
    }

    /// <summary>CONVERT(varchar, datetime, style).</summary>
    public static string DateText(DateTime d, int style)
    {
        string MonAmPm() => d.ToString("MMM", Inv) + " " + d.Day.ToString().PadLeft(2) + " " + d.Year + " " + (d.Hour % 12 == 0 ? 12 : d.Hour % 12).ToString().PadLeft(2) + ":" + d.ToString("mm", Inv) + (d.Hour < 12 ? "AM" : "PM");
        return style switch
        {
            1 => d.ToString("MM/dd/yy", Inv), 101 => d.ToString("MM/dd/yyyy", Inv),
            3 => d.ToString("dd/MM/yy", Inv), 103 => d.ToString("dd/MM/yyyy", Inv),
            4 => d.ToString("dd.MM.yy", Inv), 104 => d.ToString("dd.MM.yyyy", Inv),
            5 => d.ToString("dd-MM-yy", Inv), 105 => d.ToString("dd-MM-yyyy", Inv),
            10 => d.ToString("MM-dd-yy", Inv), 110 => d.ToString("MM-dd-yyyy", Inv),
            11 => d.ToString("yy/MM/dd", Inv), 111 => d.ToString("yyyy/MM/dd", Inv),
            12 => d.ToString("yyMMdd", Inv), 112 => d.ToString("yyyyMMdd", Inv),
            8 or 108 => d.ToString("HH:mm:ss", Inv),
            20 or 120 => d.ToString("yyyy-MM-dd HH:mm:ss", Inv),
            21 or 121 => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
            126 => d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv),
            _ => MonAmPm()
        };
    }

    public static string Str(object v, int len, int dec)
    {
        if (IsNull(v)) return null;
        var d = Math.Round(ToDecimal(v), dec, MidpointRounding.AwayFromZero);
        var s = d.ToString("F" + dec, Inv);
        return s.Length > len ? new string('*', len) : s.PadLeft(len);
    }

    /// <summary>T-SQL equality/ordering for values of the same family (text: case- and trailing-blank-insensitive).</summary>
    public static int Compare(object a, object b)
    {
        if (a is string sa && b is string sb) return string.Compare(sa.TrimEnd(' '), sb.TrimEnd(' '), StringComparison.OrdinalIgnoreCase);
        if (a is DateTime da && b is DateTime db) return da.CompareTo(db);
        if (a is double || b is double || a is float || b is float) return Convert.ToDouble(a is bool x ? (x ? 1 : 0) : a, Inv).CompareTo(Convert.ToDouble(b is bool y ? (y ? 1 : 0) : b, Inv));
        return ToDecimal(a).CompareTo(ToDecimal(b));
    }
}
