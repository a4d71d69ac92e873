// Stand-in for SQL Server Express (.\SQLEXPRESS): serves the programs' T-SQL on SQLite.
// This file: SQL Server's functions, LIKE and collations (case-insensitive text, date/time comparison) as SQLite functions.
using System.Collections.Concurrent;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public static class Functions
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly ConcurrentDictionary<string, Regex> LikeCache = new();

    static object N(object v) => v is DBNull ? null : v;
    static object Out(object v) => v ?? DBNull.Value;
    static string S(object v) { v = N(v); return v == null ? null : Types.ToText(v); }
    static long? L(object v)
    {
        v = N(v);
        if (v == null) return null;
        if (v is string s) return long.TryParse(s.Trim(), out var l) ? l : (long?)Math.Truncate(double.Parse(s, Inv));
        return Convert.ToInt64(v is double d ? Math.Truncate(d) : v, Inv);
    }
    static double? D(object v) { v = N(v); return v == null ? null : Convert.ToDouble(v, Inv); }

    public static void Bind(SqliteConnection c, Session s) { }

    public static void Register(SqliteConnection c)
    {
        // Compares in upper-cased code-point order with trailing spaces dropped, not in the
        // linguistic order of SQL Server's collations, so punctuation and non-ASCII letters can
        // sort differently.
        c.CreateCollation("TSCI", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), StringComparison.OrdinalIgnoreCase));
        c.CreateCollation("TSDT", (a, b) => string.CompareOrdinal(NormDate(a), NormDate(b)));

        c.CreateFunction("like", (object p, object v) => Out(Like(S(p), S(v), null)));
        c.CreateFunction("like", (object p, object v, object e) => Out(Like(S(p), S(v), S(e))));

        c.CreateFunction("tsql_bare", (object x) => Out(Catalog.BareName(S(x))));
        c.CreateFunction("tsql_now", () => DateTime.Now.ToString(Types.DateTimeFormat, Inv), false);
        c.CreateFunction("tsql_utcnow", () => DateTime.UtcNow.ToString(Types.DateTimeFormat, Inv), false);
        c.CreateFunction("tsql_newid", () => Guid.NewGuid().ToString("D").ToUpperInvariant(), false);
        c.CreateFunction("tsql_dateadd", (string part, object n, object d) => Out(DateAdd(part, L(n), N(d))));
        c.CreateFunction("tsql_datediff", (string part, object a, object b) => Out(DateDiff(part, N(a), N(b))));
        c.CreateFunction("tsql_datepart", (string part, object d) => Out(DatePart(part, N(d))));
        c.CreateFunction("tsql_datename", (string part, object d) => Out(DateName(part, N(d))));
        c.CreateFunction("tsql_eomonth", (object d, object n) =>
        {
            var dt = Types.ParseDate(N(d)); if (dt == null) return DBNull.Value;
            var m = new DateTime(dt.Value.Year, dt.Value.Month, 1).AddMonths((int)(L(n) ?? 0) + 1).AddDays(-1);
            return (object)m.ToString(Types.DateFormat, Inv);
        });

        c.CreateFunction("tsql_to_int", (object x, long t) => Out(Try(t, () => ToInt(N(x)))));
        c.CreateFunction("tsql_to_bit", (object x, long t) => Out(Try(t, () => ToBit(N(x)))));
        c.CreateFunction("tsql_to_float", (object x, long t) => Out(Try(t, () => N(x) is string s ? double.Parse(s, Inv) : D(x))));
        c.CreateFunction("tsql_to_decimal", (object x, long scale, long t) => Out(Try(t, () =>
        {
            var v = N(x); if (v == null) return null;
            var m = v is string s ? decimal.Parse(s.Trim(), NumberStyles.Float, Inv) : Convert.ToDecimal(v, Inv);
            m = Math.Round(m, (int)scale, MidpointRounding.AwayFromZero);
            // Scales above 0 come back as double, so digits beyond double precision are lost,
            // unlike SQL Server's exact decimal.
            return scale == 0 ? (object)(long)m : (double)m;
        })));
        c.CreateFunction("tsql_to_date", (object x, object style, long t) => Out(Try(t, () =>
        {
            var d = ToDate(N(x), L(style)); return d?.ToString(Types.DateFormat, Inv);
        })));
        c.CreateFunction("tsql_to_datetime", (object x, object style, long t) => Out(Try(t, () =>
        {
            var d = ToDate(N(x), L(style)); return d?.ToString(Types.DateTimeFormat, Inv);
        })));
        c.CreateFunction("tsql_to_time", (object x, long t) => Out(Try(t, () =>
        {
            var v = N(x); if (v == null) return null;
            var ts = Types.ParseTime(v) ?? throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
            return Types.FormatTime(ts);
        })));
        c.CreateFunction("tsql_to_guid", (object x, long t) => Out(Try(t, () =>
        {
            var v = N(x); if (v == null) return null;
            if (v is byte[] b && b.Length == 16) return new Guid(b).ToString("D").ToUpperInvariant();
            if (Guid.TryParse(v.ToString(), out var g)) return g.ToString("D").ToUpperInvariant();
            throw new SqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.");
        })));
        c.CreateFunction("tsql_to_binary", (object x) =>
        {
            var v = N(x);
            return Out(v switch { null => null, byte[] b => b, string s => Encoding.Unicode.GetBytes(s), long l => BitConverter.GetBytes((int)l).Reverse().ToArray(), _ => v });
        });
        c.CreateFunction("tsql_to_string", (object x, long len, object style) =>
        {
            var v = N(x);
            if (v == null) return DBNull.Value;
            string s;
            var st = L(style);
            if (v is string vs && st != null && (Regex.IsMatch(vs, @"^\d{4}-\d{2}-\d{2}") || Regex.IsMatch(vs, @"^\d{2}:\d{2}")) && Types.ParseDate(vs) is DateTime dd)
                s = FormatStyle(dd, st.Value);
            else if (v is double d) s = d == Math.Floor(d) && Math.Abs(d) < 1e15 ? d.ToString("0.0###############", Inv).TrimEnd('0').TrimEnd('.') : d.ToString("R", Inv);
            else s = Types.ToText(v);
            if (v is byte[] b) s = st is 1 or 2 ? (st == 1 ? "0x" : "") + Convert.ToHexString(b) : Encoding.Unicode.GetString(b);
            if (len > 0 && s.Length > len) s = s.Substring(0, (int)len);
            return (object)s;
        });

        c.CreateFunction("tsql_len", (object x) => { var s = S(x); return s == null ? DBNull.Value : (object)(long)s.TrimEnd(' ').Length; });
        c.CreateFunction("tsql_datalength", (object x) =>
        {
            var v = N(x);
            // Every integer counts 8 bytes and every string 2 bytes per character, whereas SQL
            // Server gives 4 for int and 1 per character for varchar.
            return Out(v switch { null => null, byte[] b => (long)b.Length, string s => (long)s.Length * 2, long => 8L, double => 8L, _ => (long)v.ToString().Length });
        });
        c.CreateFunction("tsql_right", (object x, object n) =>
        {
            var s = S(x); var k = L(n); if (s == null || k == null) return DBNull.Value;
            // A negative length gives an empty string, where SQL Server's RIGHT raises an error.
            return (object)(k >= s.Length ? s : s.Substring(s.Length - (int)Math.Max(0, k.Value)));
        });
        c.CreateFunction("tsql_substring", (object x, object st, object n) =>
        {
            var v = N(x); var a = L(st); var k = L(n);
            if (v == null || a == null || k == null) return DBNull.Value;
            long start = a.Value, end = a.Value + k.Value; // [start, end) 1-based
            if (v is byte[] b)
            {
                long s0 = Math.Max(1, start), e0 = Math.Min(b.Length + 1, end);
                return e0 <= s0 ? Array.Empty<byte>() : (object)b.Skip((int)s0 - 1).Take((int)(e0 - s0)).ToArray();
            }
            var s = Types.ToText(v);
            long ss = Math.Max(1, start), ee = Math.Min(s.Length + 1, end);
            return ee <= ss ? "" : (object)s.Substring((int)ss - 1, (int)(ee - ss));
        });
        c.CreateFunction("tsql_charindex", (object f, object x) => CharIndex(S(f), S(x), 1));
        c.CreateFunction("tsql_charindex", (object f, object x, object st) => CharIndex(S(f), S(x), L(st) ?? 1));
        c.CreateFunction("tsql_patindex", (object p, object x) =>
        {
            var s = S(x); var pat = S(p); if (s == null || pat == null) return DBNull.Value;
            var rx = LikeRegex(pat.Trim('%').Length == pat.Length ? pat : pat.TrimStart('%').TrimEnd('%'), null, false);
            var m = rx.Match(s);
            return (object)(m.Success ? (long)m.Index + 1 : 0L);
        });
        c.CreateFunction("tsql_replace", (object x, object a, object b) =>
        {
            var s = S(x); var f = S(a); var r = S(b);
            if (s == null || f == null || r == null) return DBNull.Value;
            if (f.Length == 0) return s;
            return (object)Regex.Replace(s, Regex.Escape(f), r.Replace("$", "$$"), RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
        });
        c.CreateFunction("tsql_replicate", (object x, object n) =>
        {
            var s = S(x); var k = L(n); if (s == null || k == null || k < 0) return DBNull.Value;
            return (object)string.Concat(Enumerable.Repeat(s, (int)k.Value));
        });
        c.CreateFunction("tsql_stuff", (object x, object st, object n, object r) =>
        {
            var s = S(x); var a = L(st); var k = L(n); var rep = S(r) ?? "";
            if (s == null || a == null || k == null || a < 1 || a > s.Length) return DBNull.Value;
            int start = (int)a.Value - 1, len = (int)Math.Min(k.Value, s.Length - start);
            return (object)(s.Substring(0, start) + rep + s.Substring(start + len));
        });
        c.CreateFunction("tsql_reverse", (object x) => { var s = S(x); return s == null ? DBNull.Value : (object)new string(s.Reverse().ToArray()); });
        c.CreateFunction("tsql_concat_ws", (object[] a) =>
        {
            var sep = S(a[0]) ?? "";
            return (object)string.Join(sep, a.Skip(1).Select(S).Where(x => x != null));
        });
        c.CreateFunction("tsql_format", (object v, object f) => Out(Format(N(v), S(f))));
        c.CreateFunction("tsql_str", (object[] a) =>
        {
            var d = D(a[0]); if (d == null) return DBNull.Value;
            int len = a.Length > 1 ? (int)(L(a[1]) ?? 10) : 10, dec = a.Length > 2 ? (int)(L(a[2]) ?? 0) : 0;
            // A result longer than len is returned whole, whereas SQL Server's STR returns len
            // asterisks: STR(123456, 3) gives '123456' here and '***' there.
            return (object)Math.Round(d.Value, dec, MidpointRounding.AwayFromZero).ToString("F" + dec, Inv).PadLeft(len);
        });
        c.CreateFunction("tsql_ceiling", (object x) => { var v = N(x); return v == null ? DBNull.Value : v is long ? v : (object)Math.Ceiling(Convert.ToDouble(v, Inv)); });
        c.CreateFunction("tsql_floor", (object x) => { var v = N(x); return v == null ? DBNull.Value : v is long ? v : (object)Math.Floor(Convert.ToDouble(v, Inv)); });
        c.CreateFunction("tsql_power", (object x, object y) => { var a = D(x); var b = D(y); return a == null || b == null ? DBNull.Value : (object)Math.Pow(a.Value, b.Value); });
        c.CreateFunction("tsql_round", (object x, object n) =>
        {
            var v = N(x); var k = L(n); if (v == null || k == null) return DBNull.Value;
            if (v is long l) { if (k >= 0) return l; var p = (long)Math.Pow(10, -k.Value); return (object)((long)Math.Round((double)l / p, MidpointRounding.AwayFromZero) * p); }
            var d = Convert.ToDouble(v, Inv);
            return k >= 0 ? Math.Round(d, (int)k.Value, MidpointRounding.AwayFromZero) : (object)(Math.Round(d / Math.Pow(10, -k.Value), MidpointRounding.AwayFromZero) * Math.Pow(10, -k.Value));
        });
        c.CreateFunction("tsql_isnumeric", (object x) =>
        {
            var v = N(x); if (v == null) return 0L;
            if (v is long || v is double) return 1L;
            // Strings such as '$' or '+', which SQL Server's ISNUMERIC counts as numeric, give 0
            // here.
            return double.TryParse(v.ToString(), NumberStyles.Float | NumberStyles.AllowThousands, Inv, out _) ? 1L : 0L;
        });
        c.CreateFunction("tsql_isdate", (object x) => Types.ParseDate(N(x) is string s ? s : null) != null ? 1L : 0L);
        c.CreateFunction("tsql_hashbytes", (object alg, object x) =>
        {
            var v = N(x); if (v == null) return DBNull.Value;
            var data = v is byte[] b ? b : v is string s ? Encoding.Unicode.GetBytes(s) : Encoding.UTF8.GetBytes(v.ToString());
            // Any other name, including 'SHA', which SQL Server takes as SHA-1, hashes with
            // SHA-256 here.
            return (object)(S(alg)?.ToUpperInvariant() switch
            {
                "MD5" => MD5.HashData(data), "SHA1" => SHA1.HashData(data), "SHA2_512" => SHA512.HashData(data), _ => SHA256.HashData(data)
            });
        });
    }

    static object Try(long tryFlag, Func<object> f)
    {
        try { return f(); }
        catch (Exception) when (tryFlag == 1) { return null; }
        catch (FormatException) { throw new SqlError(245, "Conversion failed when converting the value to the requested type."); }
    }


    static object ToInt(object v)
    {
        switch (v)
        {
            case null: return null;
            case long: return v;
            case double d: return (long)Math.Truncate(d);
            case string s:
                s = s.Trim();
                if (s.Length == 0) return 0L;
                if (long.TryParse(s, NumberStyles.AllowLeadingSign, Inv, out var l)) return l;
                throw new SqlError(245, $"Conversion failed when converting the nvarchar value '{s}' to data type int.");
            case byte[] b: { long r = 0; foreach (var x in b) r = (r << 8) | x; return r; }
        }
        return Convert.ToInt64(v, Inv);
    }

    static object ToBit(object v)
    {
        switch (v)
        {
            case null: return null;
            case string s:
                s = s.Trim();
                if (s.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1L;
                if (s.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0L;
                if (double.TryParse(s, NumberStyles.Float, Inv, out var d)) return d != 0 ? 1L : 0L;
                throw new SqlError(245, $"Conversion failed when converting the nvarchar value '{s}' to data type bit.");
        }
        return Convert.ToDouble(v, Inv) != 0 ? 1L : 0L;
    }

    static DateTime? ToDate(object v, long? style)
    {
        if (v == null) return null;
        if (v is string s && style is 103 or 105 && DateTime.TryParseExact(s.Trim(), new[] { "dd/MM/yyyy", "dd-MM-yyyy", "dd/MM/yyyy HH:mm:ss", "d/M/yyyy" }, Inv, DateTimeStyles.None, out var r1)) return r1;
        if (v is string s2 && style == 101 && DateTime.TryParseExact(s2.Trim(), new[] { "MM/dd/yyyy", "M/d/yyyy" }, Inv, DateTimeStyles.None, out var r2)) return r2;
        return Types.ParseDate(v) ?? throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
    }

    /// <summary>
    /// Styles not listed, among them 0 and 100, which SQL Server writes with a month name and an
    /// AM/PM time, fall back to yyyy-MM-dd HH:mm:ss.fff.
    /// </summary>
    static string FormatStyle(DateTime d, long style) => style switch
    {
        23 or 126 when d.TimeOfDay == TimeSpan.Zero && style == 23 => d.ToString("yyyy-MM-dd", Inv),
        23 => d.ToString("yyyy-MM-dd", Inv),
        120 => d.ToString("yyyy-MM-dd HH:mm:ss", Inv),
        121 => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv),
        126 or 127 => d.ToString("yyyy-MM-ddTHH:mm:ss.fff", Inv),
        112 => d.ToString("yyyyMMdd", Inv),
        111 => d.ToString("yyyy/MM/dd", Inv),
        103 => d.ToString("dd/MM/yyyy", Inv),
        101 => d.ToString("MM/dd/yyyy", Inv),
        104 => d.ToString("dd.MM.yyyy", Inv),
        105 => d.ToString("dd-MM-yyyy", Inv),
        108 or 8 => d.ToString("HH:mm:ss", Inv),
        114 => d.ToString("HH:mm:ss:fff", Inv),
        _ => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    };

    static string Format(object v, string f)
    {
        if (v == null || f == null) return null;
        if (v is string s)
        {
            if (Types.ParseDate(s) is DateTime d && Regex.IsMatch(s, @"^\d{4}-\d{2}-\d{2}")) return d.ToString(f, Inv);
            if (Types.ParseTime(s) is TimeSpan ts && Regex.IsMatch(s, @"^\d{2}:\d{2}")) return new DateTime(ts.Ticks).ToString(f.Replace("hh", "HH"), Inv);
            return s;
        }
        if (v is long l) return l.ToString(f, Inv);
        if (v is double db) return db.ToString(f, Inv);
        return v.ToString();
    }

    static object CharIndex(string find, string s, long start)
    {
        if (find == null || s == null) return DBNull.Value;
        int st = (int)Math.Max(0, start - 1);
        if (st > s.Length) return 0L;
        return (long)(s.IndexOf(find, st, StringComparison.OrdinalIgnoreCase) + 1);
    }

    // ---- dates ----
    static string NormDate(string s)
    {
        s = s.Trim();
        if (s.Length == 10 && s[4] == '-' && s[7] == '-') return s + " 00:00:00.0000000";
        if (s.Length >= 16 && s[4] == '-' && (s[10] == 'T' || s[10] == ' '))
        {
            var sb = new StringBuilder(s.Substring(0, 10)).Append(' ');
            var rest = s.Substring(11).TrimEnd('Z');
            return sb.Append(NormTime(rest)).ToString();
        }
        if (s.Length >= 5 && s[2] == ':') return NormTime(s);
        return s;
    }

    static string NormTime(string t)
    {
        // HH:mm[:ss[.f...]] -> HH:mm:ss.fffffff
        if (t.Length == 5) t += ":00";
        int dot = t.IndexOf('.');
        if (dot < 0) return t + ".0000000";
        var frac = t.Substring(dot + 1);
        frac = frac.Length >= 7 ? frac.Substring(0, 7) : frac.PadRight(7, '0');
        return t.Substring(0, dot) + "." + frac;
    }

    static bool DateOnly(object d) => d is string s && s.Trim().Length == 10;

    static object DateAdd(string part, long? n, object d)
    {
        if (n == null || d == null) return null;
        if (d is string ts && Regex.IsMatch(ts.Trim(), @"^\d{2}:\d{2}"))
        {
            var t = Types.ParseTime(ts).Value;
            var r = new DateTime(2000, 1, 1) + t;
            r = Add(part, n.Value, r);
            return Types.FormatTime(r.TimeOfDay);
        }
        var dt = Types.ParseDate(d) ?? throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
        var res = Add(part, n.Value, dt);
        return DateOnly(d) ? res.ToString(Types.DateFormat, Inv) : res.ToString(Types.DateTimeFormat, Inv);
    }

    static DateTime Add(string part, long n, DateTime dt) => part.ToLowerInvariant() switch
    {
        "year" or "yy" or "yyyy" => dt.AddYears((int)n),
        "quarter" or "qq" or "q" => dt.AddMonths((int)n * 3),
        "month" or "mm" or "m" => dt.AddMonths((int)n),
        "day" or "dd" or "d" or "dayofyear" or "dy" or "y" or "weekday" or "dw" => dt.AddDays(n),
        "week" or "wk" or "ww" => dt.AddDays(7 * n),
        "hour" or "hh" => dt.AddHours(n),
        "minute" or "mi" or "n" => dt.AddMinutes(n),
        "second" or "ss" or "s" => dt.AddSeconds(n),
        "millisecond" or "ms" => dt.AddMilliseconds(n),
        "microsecond" or "mcs" => dt.AddTicks(n * 10),
        "nanosecond" or "ns" => dt.AddTicks(n / 100),
        _ => throw new SqlError(155, $"'{part}' is not a recognized dateadd option.")
    };

    static object DateDiff(string part, object a, object b)
    {
        if (a == null || b == null) return null;
        DateTime x, y;
        if (a is string sa && Regex.IsMatch(sa.Trim(), @"^\d{2}:\d{2}") && b is string sb2 && Regex.IsMatch(sb2.Trim(), @"^\d{2}:\d{2}"))
        { x = new DateTime(1900, 1, 1) + Types.ParseTime(sa).Value; y = new DateTime(1900, 1, 1) + Types.ParseTime(sb2).Value; }
        else
        {
            x = Types.ParseDate(a) ?? throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
            y = Types.ParseDate(b) ?? throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
        }
        static long Floor(DateTime d, long unit) => d.Ticks / unit;
        switch (part.ToLowerInvariant())
        {
            case "year": case "yy": case "yyyy": return (long)(y.Year - x.Year);
            case "quarter": case "qq": case "q": return (long)((y.Year - x.Year) * 4 + (y.Month - 1) / 3 - (x.Month - 1) / 3);
            case "month": case "mm": case "m": return (long)((y.Year - x.Year) * 12 + y.Month - x.Month);
            case "day": case "dd": case "d": case "dayofyear": case "dy": case "y": return (long)(y.Date - x.Date).TotalDays;
            case "week": case "wk": case "ww":
                return (long)((y.Date.AddDays(-(int)y.DayOfWeek) - x.Date.AddDays(-(int)x.DayOfWeek)).TotalDays / 7);
            case "hour": case "hh": return Floor(y, TimeSpan.TicksPerHour) - Floor(x, TimeSpan.TicksPerHour);
            case "minute": case "mi": case "n": return Floor(y, TimeSpan.TicksPerMinute) - Floor(x, TimeSpan.TicksPerMinute);
            case "second": case "ss": case "s": return Floor(y, TimeSpan.TicksPerSecond) - Floor(x, TimeSpan.TicksPerSecond);
            case "millisecond": case "ms": return Floor(y, TimeSpan.TicksPerMillisecond) - Floor(x, TimeSpan.TicksPerMillisecond);
        }
        throw new SqlError(155, $"'{part}' is not a recognized datediff option.");
    }

    static object DatePart(string part, object d)
    {
        if (d == null) return null;
        var dt = (d is string s && Regex.IsMatch(s.Trim(), @"^\d{2}:\d{2}")) ? new DateTime(1900, 1, 1) + Types.ParseTime(s).Value
            : Types.ParseDate(d) ?? throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
        // Week and weekday numbers always take Sunday as the first day, as SQL Server does only
        // under SET DATEFIRST 7.
        return part.ToLowerInvariant() switch
        {
            "year" or "yy" or "yyyy" => (long)dt.Year,
            "quarter" or "qq" or "q" => (long)((dt.Month - 1) / 3 + 1),
            "month" or "mm" or "m" => (long)dt.Month,
            "day" or "dd" or "d" => (long)dt.Day,
            "dayofyear" or "dy" or "y" => (long)dt.DayOfYear,
            "weekday" or "dw" => (long)dt.DayOfWeek + 1,
            "week" or "wk" or "ww" => (long)CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dt, CalendarWeekRule.FirstDay, DayOfWeek.Sunday),
            "hour" or "hh" => (long)dt.Hour,
            "minute" or "mi" or "n" => (long)dt.Minute,
            "second" or "ss" or "s" => (long)dt.Second,
            "millisecond" or "ms" => (long)dt.Millisecond,
            _ => throw new SqlError(155, $"'{part}' is not a recognized datepart option.")
        };
    }

    static object DateName(string part, object d)
    {
        if (d == null) return null;
        var dt = Types.ParseDate(d) ?? throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
        // Month and weekday names are always English, whereas SQL Server names them in the
        // session's language.
        return part.ToLowerInvariant() switch
        {
            "month" or "mm" or "m" => dt.ToString("MMMM", Inv),
            "weekday" or "dw" => dt.DayOfWeek.ToString(),
            _ => Convert.ToString(DatePart(part, d), Inv)
        };
    }

    // ---- LIKE with SQL Server's pattern syntax ([abc], [^a], [_]) and case-insensitive matching ----
    static object Like(string pattern, string value, string escape)
    {
        if (pattern == null || value == null) return null;
        return LikeRegex(pattern, escape, true).IsMatch(value) ? 1L : 0L;
    }

    static Regex LikeRegex(string pattern, string escape, bool anchored)
    {
        var key = (anchored ? "A" : "U") + (escape ?? "") + "\u0001" + pattern;
        return LikeCache.GetOrAdd(key, _ =>
        {
            var sb = new StringBuilder(anchored ? "^" : "");
            char esc = string.IsNullOrEmpty(escape) ? '\0' : escape[0];
            for (int i = 0; i < pattern.Length; i++)
            {
                char ch = pattern[i];
                if (esc != '\0' && ch == esc && i + 1 < pattern.Length) { sb.Append(Regex.Escape(pattern[++i].ToString())); continue; }
                if (ch == '%') sb.Append(".*");
                else if (ch == '_') sb.Append('.');
                else if (ch == '[')
                {
                    int close = pattern.IndexOf(']', i + 2 <= pattern.Length ? i + 2 : i + 1);
                    if (close < 0) { sb.Append(@"\["); continue; }
                    var inner = pattern.Substring(i + 1, close - i - 1);
                    bool neg = inner.StartsWith('^');
                    if (neg) inner = inner.Substring(1);
                    var cls = new StringBuilder();
                    foreach (var x in inner) cls.Append(x == '-' ? "-" : Regex.Escape(x.ToString()).Replace("]", @"\]"));
                    sb.Append('[').Append(neg ? "^" : "").Append(cls).Append(']');
                    i = close;
                }
                else sb.Append(Regex.Escape(ch.ToString()));
            }
            if (anchored) sb.Append('$');
            return new Regex(sb.ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);
        });
    }
}
