// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// T-SQL built-in functions, registered as SQLite functions named tsql_*.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn;

public static class Functions
{
    public static Engine Eng;
    public static ExecContext Ctx;   // the statement being run
    static readonly Dictionary<string, (int Min, int Max, Func<object[], object> F)> builtins = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>Functions whose first SQLite argument is the id of the database the query runs in.</summary>
    public static readonly HashSet<string> Context = new(StringComparer.OrdinalIgnoreCase) {
        "SCHEMA_NAME", "SCHEMA_ID", "OBJECT_NAME", "OBJECT_ID", "OBJECT_SCHEMA_NAME", "OBJECTPROPERTY", "OBJECTPROPERTYEX", "COLUMNPROPERTY", "COL_NAME", "COL_LENGTH",
        "TYPE_NAME", "TYPE_ID", "DB_NAME", "DB_ID", "USER_NAME", "USER_ID", "DATABASE_PRINCIPAL_ID", "OBJECT_DEFINITION", "IS_MEMBER", "INDEXPROPERTY", "INDEX_COL",
        "IDENT_CURRENT", "HAS_PERMS_BY_NAME", "DATABASEPROPERTYEX", "HAS_DBACCESS" };
    public static bool Has(string name) => builtins.ContainsKey(name);
    public static void CheckArgs(string name, int n)
    {
        var (min, max, _) = builtins[name];
        if (Context.Contains(name)) n--;
        if (n < min || n > max) throw new SqlError(174, $"The {name.ToLowerInvariant()} function requires {(min == max ? min.ToString() : min + " to " + max)} argument(s).");
    }

    static void Def(string name, int min, int max, Func<object[], object> f) => builtins[name] = (min, max, f);
    static string S(object v) => v == null ? null : SqlType.Str(v);
    static long? L(object v) => v == null ? null : (long)SqlType.BigInt.Convert(v);
    static double? D(object v) => v == null ? null : (double)SqlType.Float.Convert(v);
    static DateTime? Dt(object v)
    {
        if (v == null) return null;
        if (v is long l) return SqlType.Epoch.AddDays(l);
        if (v is double d) return SqlType.Epoch.AddDays(d);
        if (SqlType.TryParseDate(S(v), out var r)) return r;
        throw new SqlError(241, "Conversion failed when converting date and/or time from character string.");
    }
    static bool IsNumber(object v) => v is long or double;

    public static void Register(Microsoft.Data.Sqlite.SqliteConnection c)
    {
        c.CreateCollation("TSQL_CI", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), CultureInfo.InvariantCulture, CompareOptions.IgnoreCase | CompareOptions.IgnoreKanaType | CompareOptions.IgnoreWidth));
        c.CreateCollation("TSQL_CS", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), CultureInfo.InvariantCulture, CompareOptions.None));
        void Reg(string name, Func<object[], object> f, bool det = true) => c.CreateFunction<object>(name, args =>
        {
            try
            {
                var a = args.Select(x => x is DBNull ? null : x).ToArray();
                return SqlType.ToStorage(f(a)) ?? DBNull.Value;
            }
            catch (SqlError e) { Store.PendingError = e; throw; }
        }, det);
        Reg("tsql_add", a => Add(a[0], a[1]));
        Reg("tsql_sub", a => Arith(a[0], a[1], '-'));
        Reg("tsql_div", a => Arith(a[0], a[1], '/'));
        Reg("tsql_mod", a => Arith(a[0], a[1], '%'));
        Reg("tsql_like", a => a[0] == null || a[1] == null ? null : Like(S(a[0]), S(a[1]), a.Length > 2 ? S(a[2]) : null) ? 1L : 0L);
        Reg("tsql_convert", a => Convert(S(a[0]), a[1], a.Length > 2 ? L(a[2]) : null, a.Length > 3 ? SqlType.Parse(S(a[3])) : null));
        Reg("tsql_xmlescape", a => S(a[0])?.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\r", "&#x0D;"));
        Reg("tsql_assign", a => SqlType.Parse(S(a[0])).Assign(a[1]));
        Reg("tsql_avg", a => a[1] is long && a[0] is double d ? (long)Math.Truncate(d) : a[0]);
        Reg("tsql_udf", a => Eng.CallScalarFunction(Ctx, (int)(long)a[0], (int)(long)a[1], a.Skip(2).ToArray()), false);
        foreach (var (name, def) in builtins)
        {
            var f = def.F;
            Reg("tsql_" + name.ToLowerInvariant(), f, name is not ("GETDATE" or "GETUTCDATE" or "SYSDATETIME" or "SYSUTCDATETIME" or "NEWID" or "SCOPE_IDENTITY" or "ERROR_MESSAGE"));
        }
    }

    static object Add(object a, object b)
    {
        if (a == null || b == null) return null;
        if (a is string sa && b is string sb) return sa + sb;
        if (a is byte[] ba && b is byte[] bb) return ba.Concat(bb).ToArray();
        if (a is string ds && IsNumber(b) && LooksLikeDate(ds)) return SqlType.FormatDate(Dt(ds).Value.AddDays(D(b).Value));
        return Arith(a, b, '+');
    }
    static bool LooksLikeDate(string s) => Regex.IsMatch(s, @"^\d{4}-\d\d-\d\d( \d\d:\d\d:\d\d(\.\d+)?)?$");
    static object Num(object v)
    {
        if (v is long or double) return v;
        if (v is string s)
        {
            s = s.Trim();
            if (long.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out var l)) return l;
            if (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out var d)) return d;
            throw new SqlError(245, $"Conversion failed when converting the varchar value '{s}' to data type int.");
        }
        if (v is byte[]) throw new SqlError(402, "The data types varbinary and int are incompatible in the add operator.");
        return v;
    }
    static object Arith(object a, object b, char op)
    {
        if (a == null || b == null) return null;
        if (op == '-' && a is string ds && LooksLikeDate(ds) && IsNumber(b)) return SqlType.FormatDate(Dt(ds).Value.AddDays(-D(b).Value));
        a = Num(a); b = Num(b);
        if (a is long x && b is long y)
        {
            switch (op)
            {
                case '+': return checked(x + y);
                case '-': return checked(x - y);
                case '/': if (y == 0) throw new SqlError(8134, "Divide by zero error encountered."); return x / y;
                case '%': if (y == 0) throw new SqlError(8134, "Divide by zero error encountered."); return x % y;
            }
        }
        double p = System.Convert.ToDouble(a, CultureInfo.InvariantCulture), q = System.Convert.ToDouble(b, CultureInfo.InvariantCulture);
        switch (op)
        {
            case '+': return p + q;
            case '-': return p - q;
            case '/': if (q == 0) throw new SqlError(8134, "Divide by zero error encountered."); return p / q;
            default: if (q == 0) throw new SqlError(8134, "Divide by zero error encountered."); return p % q;
        }
    }

    static readonly Dictionary<string, Regex> likeCache = new();
    public static bool Like(string value, string pattern, string escape)
    {
        string key = pattern + "\u0001" + escape;
        if (!likeCache.TryGetValue(key, out var re))
        {
            var sb = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                char ch = pattern[i];
                if (escape != null && escape.Length == 1 && ch == escape[0] && i + 1 < pattern.Length) { sb.Append(Regex.Escape(pattern[++i].ToString())); continue; }
                if (ch == '%') sb.Append(".*");
                else if (ch == '_') sb.Append('.');
                else if (ch == '[')
                {
                    int end = pattern.IndexOf(']', i + 2 <= pattern.Length ? i + 2 : i + 1);
                    if (end < 0) { sb.Append("\\["); continue; }
                    string cls = pattern.Substring(i + 1, end - i - 1);
                    bool neg = cls.StartsWith('^'); if (neg) cls = cls.Substring(1);
                    var cb = new StringBuilder(neg ? "[^" : "[");
                    foreach (char cc in cls) cb.Append(cc == '-' ? "-" : Regex.Escape(cc.ToString()).Replace("]", "\\]"));
                    sb.Append(cb).Append(']');
                    i = end;
                }
                else sb.Append(Regex.Escape(ch.ToString()));
            }
            sb.Append("$");
            re = new Regex(sb.ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);
            likeCache[key] = re;
        }
        return re.IsMatch(value.TrimEnd(' ')) || re.IsMatch(value);
    }

    static readonly string[] mon = CultureInfo.InvariantCulture.DateTimeFormat.AbbreviatedMonthNames;
    public static string DateStyle(DateTime d, long style)
    {
        string h12 = (d.Hour % 12 == 0 ? 12 : d.Hour % 12).ToString().PadLeft(2), ampm = d.Hour < 12 ? "AM" : "PM";
        string I(string f) => d.ToString(f, CultureInfo.InvariantCulture);
        return style switch
        {
            0 or 100 => $"{mon[d.Month - 1]} {d.Day,2} {d.Year} {h12}:{I("mm")}{ampm}",
            1 => I("MM/dd/yy"), 101 => I("MM/dd/yyyy"), 2 => I("yy.MM.dd"), 102 => I("yyyy.MM.dd"), 3 => I("dd/MM/yy"), 103 => I("dd/MM/yyyy"),
            4 => I("dd.MM.yy"), 104 => I("dd.MM.yyyy"), 5 => I("dd-MM-yy"), 105 => I("dd-MM-yyyy"), 6 => I("dd MMM yy"), 106 => I("dd MMM yyyy"),
            7 => I("MMM dd, yy"), 107 => I("MMM dd, yyyy"), 8 or 108 => I("HH:mm:ss"), 9 or 109 => $"{mon[d.Month - 1]} {d.Day,2} {d.Year} {h12}:{I("mm:ss:fff")}{ampm}",
            10 => I("MM-dd-yy"), 110 => I("MM-dd-yyyy"), 11 => I("yy/MM/dd"), 111 => I("yyyy/MM/dd"), 12 => I("yyMMdd"), 112 => I("yyyyMMdd"),
            13 or 113 => I("dd MMM yyyy HH:mm:ss:fff"), 14 or 114 => I("HH:mm:ss:fff"), 20 or 120 => I("yyyy-MM-dd HH:mm:ss"),
            21 or 121 => I("yyyy-MM-dd HH:mm:ss.fff"), 126 or 127 => I("yyyy-MM-ddTHH:mm:ss.fff"),
            _ => throw new SqlError(281, $"{style} is not a valid style number when converting from datetime to a character string.")
        };
    }
    static object Convert(string decl, object v, long? style, SqlType src = null)
    {
        var t = SqlType.Parse(decl);
        if (v == null) return null;
        if (t.IsString && src != null && v is long or double && src.Name is "decimal" or "numeric" or "money" or "smallmoney")
        {
            // Exact numerics keep their scale (money: 2 decimals in style 0).
            int scale = src.Name is "money" or "smallmoney" ? (style is 2 ? 4 : 2) : src.Scale;
            string r = System.Convert.ToDecimal(v, CultureInfo.InvariantCulture).ToString("F" + scale, CultureInfo.InvariantCulture);
            if (src.Name is "money" or "smallmoney" && style == 1) r = System.Convert.ToDecimal(v, CultureInfo.InvariantCulture).ToString("#,0.00", CultureInfo.InvariantCulture);
            return t.Length > 0 && r.Length > t.Length ? throw new SqlError(8115, $"Arithmetic overflow error converting {src.Name} to data type {t.Name}.") : r;
        }
        if (t.IsString && src != null && src.Name is "datetime" or "smalldatetime" && v is string sd && LooksLikeDate(sd) && style == null) style = 0;
        if (t.IsString && v is string s && style != null && LooksLikeDate(s))
        {
            var r = DateStyle(Dt(s).Value, style.Value);
            return t.Length > 0 && r.Length > t.Length ? r.Substring(0, t.Length) : r;
        }
        if (t.IsDate && v is string ds && style != null && style.Value is 103 or 3 or 104 or 4 or 105 or 5)
        {
            if (DateTime.TryParseExact(ds.Trim(), new[] { "dd/MM/yyyy", "dd.MM.yyyy", "dd-MM-yyyy", "dd/MM/yy", "dd.MM.yy", "dd-MM-yy" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out var pd))
                return t.Convert(SqlType.FormatDate(pd));
        }
        return t.Convert(v, (int)(style ?? -1));
    }

    static string CiReplace(string s, string find, string rep)
    {
        if (string.IsNullOrEmpty(find)) return s;
        var sb = new StringBuilder(); int i = 0;
        while (true)
        {
            int j = s.IndexOf(find, i, StringComparison.OrdinalIgnoreCase);
            if (j < 0) { sb.Append(s, i, s.Length - i); break; }
            sb.Append(s, i, j - i).Append(rep); i = j + find.Length;
        }
        return sb.ToString();
    }
    static int DiffUnits(string part, DateTime a, DateTime b) => Part(part) switch
    {
        "year" => b.Year - a.Year,
        "quarter" => (b.Year - a.Year) * 4 + (b.Month - 1) / 3 - (a.Month - 1) / 3,
        "month" => (b.Year - a.Year) * 12 + b.Month - a.Month,
        "day" or "dayofyear" => (int)(b.Date - a.Date).TotalDays,
        "week" => (int)((b.Date.AddDays(-(int)b.DayOfWeek) - a.Date.AddDays(-(int)a.DayOfWeek)).TotalDays / 7),
        "hour" => (int)((b.Ticks / TimeSpan.TicksPerHour) - (a.Ticks / TimeSpan.TicksPerHour)),
        "minute" => (int)((b.Ticks / TimeSpan.TicksPerMinute) - (a.Ticks / TimeSpan.TicksPerMinute)),
        "second" => (int)((b.Ticks / TimeSpan.TicksPerSecond) - (a.Ticks / TimeSpan.TicksPerSecond)),
        "millisecond" => (int)((b.Ticks / TimeSpan.TicksPerMillisecond) - (a.Ticks / TimeSpan.TicksPerMillisecond)),
        var p => throw new SqlError(155, $"'{p}' is not a recognized datediff option.")
    };
    static string Part(string p) => p.ToLowerInvariant() switch
    {
        "yy" or "yyyy" or "year" => "year", "qq" or "q" or "quarter" => "quarter", "mm" or "m" or "month" => "month",
        "dy" or "y" or "dayofyear" => "dayofyear", "dd" or "d" or "day" => "day", "wk" or "ww" or "week" => "week",
        "dw" or "w" or "weekday" => "weekday", "hh" or "hour" => "hour", "mi" or "n" or "minute" => "minute",
        "ss" or "s" or "second" => "second", "ms" or "millisecond" => "millisecond", var x => x
    };
    static object DatePart(string part, DateTime d) => Part(part) switch
    {
        "year" => d.Year, "quarter" => (d.Month - 1) / 3 + 1, "month" => d.Month, "dayofyear" => d.DayOfYear, "day" => d.Day,
        "week" => CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday),
        "weekday" => (int)d.DayOfWeek + 1, "hour" => d.Hour, "minute" => d.Minute, "second" => d.Second, "millisecond" => d.Millisecond,
        var p => throw new SqlError(155, $"'{p}' is not a recognized datepart option.")
    };

    static Functions()
    {
        Def("UPPER", 1, 1, a => S(a[0])?.ToUpperInvariant());
        Def("LOWER", 1, 1, a => S(a[0])?.ToLowerInvariant());
        Def("LEN", 1, 1, a => a[0] == null ? null : (object)(long)S(a[0]).TrimEnd(' ').Length);
        Def("LEFT", 2, 2, a => a[0] == null || a[1] == null ? null : L(a[1]) < 0 ? throw new SqlError(536, "Invalid length parameter passed to the left function.") : S(a[0]).Substring(0, (int)Math.Min(S(a[0]).Length, L(a[1]).Value)));
        Def("RIGHT", 2, 2, a => a[0] == null || a[1] == null ? null : L(a[1]) < 0 ? throw new SqlError(536, "Invalid length parameter passed to the right function.") : S(a[0]).Substring(S(a[0]).Length - (int)Math.Min(S(a[0]).Length, L(a[1]).Value)));
        Def("LTRIM", 1, 1, a => S(a[0])?.TrimStart(' '));
        Def("RTRIM", 1, 1, a => S(a[0])?.TrimEnd(' '));
        Def("SUBSTRING", 3, 3, a =>
        {
            if (a[0] == null || a[1] == null || a[2] == null) return null;
            long start = L(a[1]).Value, len = L(a[2]).Value;
            if (len < 0) throw new SqlError(537, "Invalid length parameter passed to the LEFT or SUBSTRING function.");
            if (a[0] is byte[] b) { long bs = Math.Max(1, start), be = Math.Min(b.Length + 1, start + len); return be <= bs ? Array.Empty<byte>() : b.Skip((int)bs - 1).Take((int)(be - bs)).ToArray(); }
            string s = S(a[0]); long st = Math.Max(1, start), en = Math.Min(s.Length + 1, start + len);
            return en <= st ? "" : s.Substring((int)st - 1, (int)(en - st));
        });
        Def("CHARINDEX", 2, 3, a =>
        {
            if (a[0] == null || a[1] == null) return null;
            int start = a.Length > 2 && a[2] != null ? (int)Math.Max(1, L(a[2]).Value) : 1;
            string s = S(a[1]); if (start > s.Length) return 0L;
            return (long)(s.IndexOf(S(a[0]), start - 1, StringComparison.OrdinalIgnoreCase) + 1);
        });
        Def("PATINDEX", 2, 2, a =>
        {
            if (a[0] == null || a[1] == null) return null;
            string p = S(a[0]), s = S(a[1]);
            for (int i = 0; i < s.Length; i++)
                for (int j = s.Length; j > i; j--) if (Like(s.Substring(i, j - i), p.TrimStart('%').TrimEnd('%'), null)) return (long)(i + 1);
            return 0L;
        });
        Def("REPLACE", 3, 3, a => a[0] == null || a[1] == null || a[2] == null ? null : CiReplace(S(a[0]), S(a[1]), S(a[2])));
        Def("DATALENGTH", 1, 1, a => a[0] switch { null => null, byte[] b => (long)b.Length, long l => l > int.MaxValue || l < int.MinValue ? 8L : 4L, double => 8L, var v => (long)(S(v).Length * 2) });
        Def("ABS", 1, 1, a => a[0] switch { null => null, long l => Math.Abs(l), var v => Math.Abs(D(v).Value) });
        Def("ROUND", 2, 3, a =>
        {
            if (a[0] == null || a[1] == null) return null;
            int n = (int)L(a[1]).Value; bool trunc = a.Length > 2 && a[2] != null && L(a[2]) != 0;
            double v = D(a[0]).Value, f = Math.Pow(10, n);
            double r = trunc ? Math.Truncate(v * f) / f : n >= 0 ? Math.Round(v, Math.Min(15, n), MidpointRounding.AwayFromZero) : Math.Round(v * f, MidpointRounding.AwayFromZero) / f;
            return a[0] is long ? (object)(long)r : r;
        });
        Def("FLOOR", 1, 1, a => a[0] switch { null => null, long l => l, var v => Math.Floor(D(v).Value) });
        Def("CEILING", 1, 1, a => a[0] switch { null => null, long l => l, var v => Math.Ceiling(D(v).Value) });
        Def("POWER", 2, 2, a => a[0] == null || a[1] == null ? null : a[0] is long && a[1] is long ? (object)(long)Math.Pow(L(a[0]).Value, L(a[1]).Value) : Math.Pow(D(a[0]).Value, D(a[1]).Value));
        Def("SQRT", 1, 1, a => a[0] == null ? null : Math.Sqrt(D(a[0]).Value));
        Def("SIGN", 1, 1, a => a[0] switch { null => null, long l => (long)Math.Sign(l), var v => (double)Math.Sign(D(v).Value) });
        Def("REPLICATE", 2, 2, a => a[0] == null || a[1] == null ? null : string.Concat(Enumerable.Repeat(S(a[0]), (int)Math.Max(0, L(a[1]).Value))));
        Def("SPACE", 1, 1, a => a[0] == null ? null : new string(' ', (int)Math.Max(0, L(a[0]).Value)));
        Def("REVERSE", 1, 1, a => a[0] == null ? null : new string(S(a[0]).Reverse().ToArray()));
        Def("STUFF", 4, 4, a =>
        {
            if (a[0] == null || a[1] == null || a[2] == null) return null;
            string s = S(a[0]); int st = (int)L(a[1]).Value, len = (int)L(a[2]).Value;
            if (st < 1 || st > s.Length || len < 0) return null;
            return s.Substring(0, st - 1) + (S(a[3]) ?? "") + (st - 1 + len < s.Length ? s.Substring(st - 1 + len) : "");
        });
        Def("QUOTENAME", 1, 2, a =>
        {
            if (a[0] == null) return null;
            string q = a.Length > 1 && a[1] != null ? S(a[1]) : "[";
            string s = S(a[0]);
            return q switch { "[" or "]" => "[" + s.Replace("]", "]]") + "]", "'" => "'" + s.Replace("'", "''") + "'", "\"" => "\"" + s.Replace("\"", "\"\"") + "\"", _ => null };
        });
        Def("STR", 1, 3, a =>
        {
            if (a[0] == null) return null;
            int len = a.Length > 1 ? (int)L(a[1]).Value : 10, dec = a.Length > 2 ? (int)L(a[2]).Value : 0;
            string s = Math.Round(D(a[0]).Value, dec, MidpointRounding.AwayFromZero).ToString("F" + dec, CultureInfo.InvariantCulture);
            return s.Length > len ? new string('*', len) : s.PadLeft(len);
        });
        Def("CHAR", 1, 1, a => a[0] == null ? null : ((char)L(a[0]).Value).ToString());
        Def("NCHAR", 1, 1, a => a[0] == null ? null : ((char)L(a[0]).Value).ToString());
        Def("ASCII", 1, 1, a => string.IsNullOrEmpty(S(a[0])) ? null : (long)S(a[0])[0]);
        Def("UNICODE", 1, 1, a => string.IsNullOrEmpty(S(a[0])) ? null : (long)S(a[0])[0]);
        Def("NEWID", 0, 0, a => Guid.NewGuid().ToString().ToUpperInvariant());
        Def("GETDATE", 0, 0, a => SqlType.FormatDate(DateTime.Now));
        Def("SYSDATETIME", 0, 0, a => SqlType.FormatDate(DateTime.Now));
        Def("GETUTCDATE", 0, 0, a => SqlType.FormatDate(DateTime.UtcNow));
        Def("SYSUTCDATETIME", 0, 0, a => SqlType.FormatDate(DateTime.UtcNow));
        Def("DATEADD", 3, 3, a =>
        {
            if (a[1] == null || a[2] == null) return null;
            var d = Dt(a[2]).Value; long n = L(a[1]).Value;
            d = Part(S(a[0])) switch
            {
                "year" => d.AddYears((int)n), "quarter" => d.AddMonths((int)n * 3), "month" => d.AddMonths((int)n), "dayofyear" or "day" or "weekday" => d.AddDays(n),
                "week" => d.AddDays(7 * n), "hour" => d.AddHours(n), "minute" => d.AddMinutes(n), "second" => d.AddSeconds(n), "millisecond" => d.AddMilliseconds(n),
                var p => throw new SqlError(155, $"'{p}' is not a recognized dateadd option.")
            };
            return SqlType.FormatDate(d);
        });
        Def("DATEDIFF", 3, 3, a => a[1] == null || a[2] == null ? null : (long)DiffUnits(S(a[0]), Dt(a[1]).Value, Dt(a[2]).Value));
        Def("DATEPART", 2, 2, a => a[1] == null ? null : System.Convert.ToInt64(DatePart(S(a[0]), Dt(a[1]).Value)));
        Def("DATENAME", 2, 2, a =>
        {
            if (a[1] == null) return null;
            var d = Dt(a[1]).Value; string p = Part(S(a[0]));
            return p == "month" ? d.ToString("MMMM", CultureInfo.InvariantCulture) : p == "weekday" ? d.DayOfWeek.ToString() : SqlType.Str(System.Convert.ToInt64(DatePart(p, d)));
        });
        Def("YEAR", 1, 1, a => a[0] == null ? null : (long)Dt(a[0]).Value.Year);
        Def("MONTH", 1, 1, a => a[0] == null ? null : (long)Dt(a[0]).Value.Month);
        Def("DAY", 1, 1, a => a[0] == null ? null : (long)Dt(a[0]).Value.Day);
        Def("ISNUMERIC", 1, 1, a => a[0] is long or double || (a[0] is string s && double.TryParse(s.Trim(), NumberStyles.Float | NumberStyles.AllowCurrencySymbol, CultureInfo.InvariantCulture, out _)) ? 1L : 0L);
        Def("ISDATE", 1, 1, a => a[0] is string s && SqlType.TryParseDate(s, out _) ? 1L : 0L);
        Def("HOST_NAME", 0, 0, a => Ctx.Session.Host);
        Def("APP_NAME", 0, 0, a => Ctx.Session.App);
        Def("ERROR_MESSAGE", 0, 0, a => Ctx.CaughtError?.Message);
        Def("ERROR_NUMBER", 0, 0, a => (long?)Ctx.CaughtError?.Number);
        Def("ERROR_SEVERITY", 0, 0, a => (long?)Ctx.CaughtError?.Class);
        Def("ERROR_STATE", 0, 0, a => (long?)Ctx.CaughtError?.State);
        Def("ERROR_LINE", 0, 0, a => Ctx.CaughtError == null ? null : 1L);
        Def("ERROR_PROCEDURE", 0, 0, a => null);
        Def("SCOPE_IDENTITY", 0, 0, a => Ctx.Session.Identity);
        Def("SERVERPROPERTY", 1, 1, a => Eng.ServerProperty(Ctx, S(a[0])));
        Def("SUSER_SNAME", 0, 1, a => a.Length == 0 || a[0] == null ? Ctx.Session.Login.Name : Eng.LoginBySid(a[0]));
        Def("SUSER_NAME", 0, 1, a => a.Length == 0 || a[0] == null ? Ctx.Session.Login.Name : Eng.Server.Logins.FirstOrDefault(l => l.Id == L(a[0]))?.Name);
        Def("IS_SRVROLEMEMBER", 1, 2, a =>
        {
            var role = Server.ServerRoles.FirstOrDefault(r => r.Name.Equals(S(a[0]), StringComparison.OrdinalIgnoreCase));
            if (role.Name == null) return null;
            var login = a.Length > 1 && a[1] != null ? Eng.Server.FindLogin(S(a[1])) : Ctx.Session.Login;
            return login == null ? null : Eng.Server.ServerRoleMembers.Contains((role.Id, login.Id)) ? 1L : 0L;
        });
        Def("SQL_VARIANT_PROPERTY", 2, 2, a => a[0] == null ? null : S(a[1])?.ToLowerInvariant() switch
        {
            "basetype" => a[0] switch { long l => l > int.MaxValue || l < int.MinValue ? "bigint" : "int", double => "float", byte[] => "varbinary", _ => "nvarchar" },
            "maxlength" => a[0] switch { long => 8L, double => 8L, byte[] b => (long)b.Length, var v => (long)(S(v).Length * 2) },
            _ => null
        });
        // Catalog functions: the first argument is the id of the database the query runs in.
        Def("SCHEMA_NAME", 0, 1, a => Eng.Catalog.SchemaName(Ctx, Db(a), a.Length > 1 ? a[1] : null, a.Length > 1));
        Def("SCHEMA_ID", 0, 1, a => Eng.Catalog.SchemaId(Ctx, Db(a), a.Length > 1 ? S(a[1]) : null, a.Length > 1));
        Def("OBJECT_NAME", 1, 2, a => Eng.Catalog.ObjectName(Db(a, 2), L(a[1]), false));
        Def("OBJECT_SCHEMA_NAME", 1, 2, a => Eng.Catalog.ObjectName(Db(a, 2), L(a[1]), true));
        Def("OBJECT_ID", 1, 2, a => Eng.Catalog.ObjectId(Ctx, Db(a), S(a[1]), a.Length > 2 ? S(a[2]) : null));
        Def("OBJECTPROPERTY", 2, 2, a => Eng.Catalog.ObjectProperty(Db(a), L(a[1]), S(a[2])));
        Def("OBJECTPROPERTYEX", 2, 2, a => Eng.Catalog.ObjectProperty(Db(a), L(a[1]), S(a[2])));
        Def("COLUMNPROPERTY", 3, 3, a => Eng.Catalog.ColumnProperty(Db(a), L(a[1]), S(a[2]), S(a[3])));
        Def("COL_NAME", 2, 2, a => Eng.Catalog.ColName(Db(a), L(a[1]), L(a[2])));
        Def("COL_LENGTH", 2, 2, a => Eng.Catalog.ColLength(Ctx, Db(a), S(a[1]), S(a[2])));
        Def("TYPE_NAME", 1, 1, a => Eng.Catalog.TypeName(Db(a), L(a[1])));
        Def("TYPE_ID", 1, 1, a => Eng.Catalog.TypeId(Db(a), S(a[1])));
        Def("DB_NAME", 0, 1, a => a.Length > 1 && a[1] != null ? Eng.Server.FindDatabase((int)L(a[1]).Value)?.Name : Db(a).Name);
        Def("DB_ID", 0, 1, a => a.Length > 1 ? (long?)Eng.Server.FindDatabase(S(a[1]) ?? "")?.Id : Db(a).Id);
        Def("USER_NAME", 0, 1, a => a.Length > 1 && a[1] != null ? Db(a).Principal((int)L(a[1]).Value)?.Name : Eng.UserName(Ctx, Db(a)));
        Def("USER_ID", 0, 1, a => (long?)(a.Length > 1 && a[1] != null ? Db(a).Principal(S(a[1])) : Db(a).Principal(Eng.UserName(Ctx, Db(a))))?.Id);
        Def("DATABASE_PRINCIPAL_ID", 0, 1, a => (long?)(a.Length > 1 && a[1] != null ? Db(a).Principal(S(a[1])) : Db(a).Principal(Eng.UserName(Ctx, Db(a))))?.Id);
        Def("OBJECT_DEFINITION", 1, 1, a => Db(a).Obj((int)(L(a[1]) ?? 0))?.Definition);
        Def("IS_MEMBER", 1, 1, a => Eng.Catalog.IsMember(Ctx, Db(a), S(a[1])));
        Def("HAS_DBACCESS", 1, 1, a => Eng.Server.FindDatabase(S(a[1]) ?? "") is Database d ? (Eng.Server.HasAccess(Ctx.Session.Login, d) ? 1L : 0L) : null);
        Def("HAS_PERMS_BY_NAME", 3, 5, a => 1L);
        Def("INDEXPROPERTY", 3, 3, a => Eng.Catalog.IndexProperty(Db(a), L(a[1]), S(a[2]), S(a[3])));
        Def("INDEX_COL", 3, 3, a => Eng.Catalog.IndexCol(Ctx, Db(a), S(a[1]), L(a[2]), L(a[3])));
        Def("IDENT_CURRENT", 1, 1, a => Eng.Catalog.IdentCurrent(Ctx, Db(a), S(a[1])));
        Def("DATABASEPROPERTYEX", 2, 2, a => Eng.DatabaseProperty(Eng.Server.FindDatabase(S(a[1]) ?? ""), S(a[2])));
    }
    static Database Db(object[] a, int dbArg = 0)
    {
        if (dbArg > 0 && a.Length > dbArg && a[dbArg] != null) return Eng.Server.FindDatabase((int)L(a[dbArg]).Value);
        return Eng.Server.FindDatabase((int)(long)a[0]);
    }
}
