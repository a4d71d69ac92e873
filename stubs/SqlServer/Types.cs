// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: SQL Server types over SQLite values (how parameters are stored, how result columns are typed and sent back).
using System.Globalization;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

public static class Types
{
    public const string DateTimeFormat = "yyyy-MM-dd HH:mm:ss.fff";
    public const string DateFormat = "yyyy-MM-dd";
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    public static string BaseType(string type)
    {
        if (string.IsNullOrEmpty(type)) return "";
        int p = type.IndexOf('(');
        return (p < 0 ? type : type.Substring(0, p)).Trim().ToLowerInvariant();
    }

    public static bool IsTextType(string type) => BaseType(type) is "nvarchar" or "varchar" or "nchar" or "char" or "text" or "ntext" or "sysname" or "xml";
    public static bool IsDateType(string type) => BaseType(type) is "date" or "datetime" or "datetime2" or "smalldatetime" or "time" or "datetimeoffset";

    public static string FormatTime(TimeSpan t)
    {
        var s = new DateTime(t.Ticks % TimeSpan.TicksPerDay).ToString("HH:mm:ss", Inv);
        long frac = t.Ticks % TimeSpan.TicksPerSecond;
        return frac == 0 ? s : s + "." + frac.ToString("0000000", Inv);
    }

    // a parameter/variable value as stored in SQLite
    public static object ToSqlite(object v, string type)
    {
        if (v == null || v is DBNull) return null;
        var bt = BaseType(type);
        switch (v)
        {
            case bool b: return b ? 1L : 0L;
            // Fractional seconds are cut to three digits here, where SQL Server keeps seven for
            // datetime2.
            case DateTime d: return bt == "date" ? d.ToString(DateFormat, Inv) : d.ToString(DateTimeFormat, Inv);
            // The offset is dropped here, where SQL Server's datetimeoffset keeps it.
            case DateTimeOffset o: return o.DateTime.ToString(DateTimeFormat, Inv);
            case TimeSpan t: return FormatTime(t);
            case Guid g: return g.ToString("D").ToUpperInvariant();
            // Decimals are stored as double, so digits beyond double precision are lost, unlike
            // SQL Server's exact decimal.
            case decimal m: return (double)m;
            case int i: return (long)i;
            case short sh: return (long)sh;
            case byte by: return (long)by;
            case float f: return (double)f;
        }
        return v;
    }

    public static DateTime? ParseDate(object v)
    {
        switch (v)
        {
            case null: return null;
            case DateTime d: return d;
            case string s:
            {
                s = s.Trim();
                if (s.Length == 0) return new DateTime(1900, 1, 1);
                string[] fmts = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyy-MM-ddTHH:mm", "yyyyMMdd", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK", "yyyy-MM-dd HH:mm:ss.FFFFFFFK", "HH:mm:ss.FFFFFFF", "HH:mm", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss", "yyyyMMdd HH:mm:ss" };
                if (DateTime.TryParseExact(s, fmts, Inv, DateTimeStyles.AllowWhiteSpaces | DateTimeStyles.NoCurrentDateDefault, out var r))
                {
                    if (r.Year == 1 && s.Length <= 16 && s.Contains(':') && !s.Contains('-')) r = new DateTime(1900, 1, 1) + r.TimeOfDay;
                    return r;
                }
                if (DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, out r)) return r;
                return null;
            }
            case long l: return new DateTime(1900, 1, 1).AddDays(l);
            case double dd: return new DateTime(1900, 1, 1).AddDays(dd);
        }
        return null;
    }

    public static TimeSpan? ParseTime(object v)
    {
        switch (v)
        {
            case null: return null;
            case TimeSpan t: return t;
            case string s:
                if (TimeSpan.TryParseExact(s.Trim(), new[] { @"hh\:mm\:ss\.FFFFFFF", @"hh\:mm\:ss", @"hh\:mm" }, Inv, out var ts)) return ts;
                var d = ParseDate(s);
                return d?.TimeOfDay;
            case DateTime dt: return dt.TimeOfDay;
        }
        return null;
    }

    // a SQLite value converted to a variable's declared type
    public static object FromExpr(object v, string type)
    {
        if (v == null || v is DBNull) return null;
        switch (BaseType(type))
        {
            case "int": case "bigint": case "smallint": case "tinyint":
                // This message always names nvarchar and int, where SQL Server names the actual
                // source and target types, such as bigint.
                if (v is string s0) { if (long.TryParse(s0.Trim(), out var l0)) return l0; throw new SqlError(245, $"Conversion failed when converting the nvarchar value '{s0}' to data type int."); }
                return Convert.ToInt64(v, Inv);
            case "bit":
                // Any string other than "true" or "1" gives 0 here, where SQL Server turns '2'
                // into 1 and raises a conversion error for a non-numeric string other than TRUE or
                // FALSE.
                if (v is string sb) return sb.Equals("true", StringComparison.OrdinalIgnoreCase) || sb == "1" ? 1L : 0L;
                return Convert.ToDouble(v, Inv) != 0 ? 1L : 0L;
            case "float": case "real": return Convert.ToDouble(v, Inv);
            case "decimal": case "numeric": case "money": case "smallmoney": return Convert.ToDecimal(v, Inv);
            case "date": return ParseDate(v)?.Date;
            case "datetime": case "datetime2": case "smalldatetime": case "datetimeoffset": return ParseDate(v);
            case "time": return ParseTime(v);
            case "uniqueidentifier": return v is Guid g ? g : v is byte[] b && b.Length == 16 ? new Guid(b) : Guid.Parse(v.ToString());
            case "varbinary": case "binary": case "image": return v is byte[] ? v : System.Text.Encoding.Unicode.GetBytes(v.ToString());
            case "nvarchar": case "varchar": case "nchar": case "char": case "sysname": case "text": case "ntext": case "xml":
                return ToText(v);
        }
        return v;
    }

    public static string ToText(object v) => v switch
    {
        null => null,
        string s => s,
        double d => d.ToString("R", Inv),
        DateTime dt => dt.ToString(DateTimeFormat, Inv),
        byte[] b => "0x" + Convert.ToHexString(b),
        _ => Convert.ToString(v, Inv)
    };

    public static object Add(object a, object b)
    {
        if (a == null || b == null) return null;
        if (a is string || b is string) return ToText(a) + ToText(b);
        if (a is long la && b is long lb) return la + lb;
        return Convert.ToDouble(a, Inv) + Convert.ToDouble(b, Inv);
    }

    static readonly Regex DateRx = new(@"^\d{4}-\d{2}-\d{2}$");
    static readonly Regex DateTimeRx = new(@"^\d{4}-\d{2}-\d{2}[ T]\d{2}:\d{2}(:\d{2}(\.\d{1,7})?)?$");
    static readonly Regex TimeRx = new(@"^\d{2}:\d{2}:\d{2}(\.\d{1,7})?$");

    // Builds the typed result set: declared column types first, then the hint of an outer CAST/CONVERT, then the values.
    public static ResultSet BuildResult(Session.RawResult raw, List<string> decl, List<string> hints, List<string> names)
    {
        var rs = new ResultSet();
        int n = raw.Names.Count;
        for (int c = 0; c < n; c++)
        {
            string hint = hints != null && c < hints.Count ? hints[c] : null;
            string d = decl[c];
            string type = hint ?? (IsStorageName(d) ? null : d);
            bool aliased = names != null && c < names.Count && names[c] != null;
            var name = aliased ? names[c] : raw.Names[c];
            // a column without a name (an expression) comes back unnamed, as from SQL Server
            if (!aliased && (name.Contains('(') || name.Contains(' ') || name.Contains('\'') || name.Contains('@'))) name = "";
            var col = type != null ? ColumnOf(name, type) : Infer(name, raw, c);
            // values must convert; else fall back to what the values are
            if (!ConvertColumn(col, raw, c, out var values))
            {
                col = Infer(name, raw, c);
                ConvertColumn(col, raw, c, out values);
            }
            rs.Columns.Add(col);
            for (int r = 0; r < raw.Rows.Count; r++)
            {
                if (c == 0) rs.Rows.Add(new object[n]);
                rs.Rows[r][c] = values[r];
            }
        }
        if (n == 0) return rs;
        return rs;
    }

    static bool IsStorageName(string d) => string.IsNullOrEmpty(d) || d is "INTEGER" or "TEXT" or "REAL" or "BLOB" or "NUMERIC";

    public static Column ColumnOf(string name, string type)
    {
        var bt = BaseType(type);
        var m = Regex.Match(type, @"\(\s*(-?\d+|max)\s*(,\s*(\d+)\s*)?\)", RegexOptions.IgnoreCase);
        bool max = m.Success && (m.Groups[1].Value == "-1" || m.Groups[1].Value.Equals("max", StringComparison.OrdinalIgnoreCase));
        switch (bt)
        {
            case "int": case "integer": return new Column(name, ColType.Int) { Size = 4 };
            case "bigint": return new Column(name, ColType.Int) { Size = 8 };
            case "smallint": return new Column(name, ColType.Int) { Size = 2 };
            case "tinyint": return new Column(name, ColType.Int) { Size = 1 };
            case "bit": return new Column(name, ColType.Bit);
            case "float": case "real": case "double": return new Column(name, ColType.Float);
            case "decimal": case "numeric": case "money": case "smallmoney":
            {
                byte scale = (byte)(bt.Contains("money") ? 4 : m.Success && m.Groups[3].Success ? int.Parse(m.Groups[3].Value) : 0);
                // Money and smallmoney get precision 18 here, where SQL Server reports 19 and 10.
                byte prec = (byte)(m.Success && int.TryParse(m.Groups[1].Value, out var p) ? p : 18);
                // Numeric without a precision gets 38 here, where SQL Server's default for both
                // decimal and numeric is 18.
                if (bt == "numeric" && !m.Success) prec = 38;
                return new Column(name, ColType.Decimal) { Scale = scale, Precision = prec };
            }
            case "datetime": case "smalldatetime": return new Column(name, ColType.DateTime);
            // The scale is always 7 here, even for datetime2(3), and datetimeoffset loses its
            // offset type, unlike SQL Server, which reports the declared scale and type.
            case "datetime2": case "datetimeoffset": return new Column(name, ColType.DateTime2) { Scale = 7 };
            case "date": return new Column(name, ColType.Date);
            case "time": return new Column(name, ColType.Time) { Scale = 7 };
            case "uniqueidentifier": return new Column(name, ColType.Guid);
            case "varbinary": case "binary": case "image": case "rowversion": case "timestamp":
                return new Column(name, ColType.VarBinary) { Size = max || bt == "image" ? -1 : 8000 };
            case "ntext": case "text": case "xml": return new Column(name, ColType.NVarChar) { Size = -1 };
        }
        // The declared length is dropped: any varchar(n) or nvarchar(n) other than max is reported
        // as nvarchar with size 4000, where SQL Server reports the declared type and length.
        return new Column(name, ColType.NVarChar) { Size = max ? -1 : 4000 };
    }

    static Column Infer(string name, Session.RawResult raw, int c)
    {
        bool any = false, allLong = true, allNum = true, allBlob = true, allDate = true, allDateTime = true, allTime = true;
        long min = 0, maxv = 0;
        foreach (var row in raw.Rows)
        {
            var v = row[c];
            if (v == null) continue;
            any = true;
            if (v is long l) { min = Math.Min(min, l); maxv = Math.Max(maxv, l); } else allLong = false;
            if (!(v is long || v is double)) allNum = false;
            if (!(v is byte[])) allBlob = false;
            var s = v as string;
            if (s == null || !DateRx.IsMatch(s)) allDate = false;
            if (s == null || !(DateTimeRx.IsMatch(s) || DateRx.IsMatch(s))) allDateTime = false;
            if (s == null || !TimeRx.IsMatch(s)) allTime = false;
        }
        if (!any) return new Column(name, ColType.NVarChar) { Size = 4000 };
        if (allLong) return new Column(name, ColType.Int) { Size = min < int.MinValue || maxv > int.MaxValue ? 8 : 4 };
        if (allNum) return new Column(name, ColType.Float);
        if (allBlob) return new Column(name, ColType.VarBinary) { Size = -1 };
        if (allDate) return new Column(name, ColType.Date);
        if (allDateTime) return new Column(name, ColType.DateTime);
        if (allTime) return new Column(name, ColType.Time) { Scale = 7 };
        return new Column(name, ColType.NVarChar) { Size = 4000 };
    }

    static bool ConvertColumn(Column col, Session.RawResult raw, int c, out object[] values)
    {
        values = new object[raw.Rows.Count];
        for (int r = 0; r < raw.Rows.Count; r++)
        {
            var v = raw.Rows[r][c];
            if (v == null) { values[r] = null; continue; }
            try
            {
                object o;
                switch (col.Type)
                {
                    case ColType.Int:
                        if (v is string s) { if (!long.TryParse(s.Trim(), NumberStyles.Integer, Inv, out var l)) return false; o = l; }
                        else if (v is byte[]) return false;
                        else o = v is double dd ? (long)Math.Truncate(dd) : Convert.ToInt64(v, Inv);
                        if (col.Size == 4 && ((long)o > int.MaxValue || (long)o < int.MinValue)) col.Size = 8;
                        break;
                    case ColType.Bit:
                        if (v is string sb) { if (sb.Equals("true", StringComparison.OrdinalIgnoreCase) || sb == "1") o = true; else if (sb.Equals("false", StringComparison.OrdinalIgnoreCase) || sb == "0") o = false; else return false; }
                        else if (v is byte[]) return false;
                        else o = Convert.ToDouble(v, Inv) != 0;
                        break;
                    case ColType.Float:
                        if (v is string sf) { if (!double.TryParse(sf, NumberStyles.Float, Inv, out var df)) return false; o = df; }
                        else if (v is byte[]) return false;
                        else o = Convert.ToDouble(v, Inv);
                        break;
                    case ColType.Decimal:
                        if (v is string sd) { if (!decimal.TryParse(sd, NumberStyles.Float, Inv, out var md)) return false; o = md; }
                        else if (v is byte[]) return false;
                        else o = Convert.ToDecimal(v, Inv);
                        break;
                    case ColType.DateTime: case ColType.DateTime2: case ColType.Date:
                    {
                        if (!(v is string)) return false;
                        var d = ParseDate(v);
                        if (d == null) return false;
                        o = col.Type == ColType.Date ? d.Value.Date : d.Value;
                        break;
                    }
                    case ColType.Time:
                    {
                        var t = ParseTime(v);
                        if (t == null) return false;
                        o = t.Value;
                        break;
                    }
                    case ColType.Guid:
                        if (v is byte[] gb && gb.Length == 16) o = new Guid(gb);
                        else if (v is string gs && Guid.TryParse(gs, out var g)) o = g;
                        else return false;
                        break;
                    case ColType.VarBinary:
                        if (v is byte[] bb) o = bb;
                        else return false;
                        break;
                    default:
                        o = ToText(v);
                        if (col.Size > 0 && ((string)o).Length > 4000) col.Size = -1;
                        break;
                }
                values[r] = o;
            }
            catch (FormatException) { return false; }
            catch (InvalidCastException) { return false; }
            catch (OverflowException) { return false; }
        }
        return true;
    }
}
