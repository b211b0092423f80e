// Stand-in for SQL Server written for this project's tests (a plain stand-in for a host; not SQL Server).
// SQL Server data types: names, catalog ids, parsing, and value conversion between T-SQL types.
using System.Globalization;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

/// <summary>An error that goes back to the client as an ERROR token.</summary>
public sealed class SqlError : Exception
{
    public int Number; public byte State; public byte Class; public bool AbortBatch;
    public SqlError(int number, string message, byte cls = 16, byte state = 1) : base(message) { Number = number; Class = cls; State = state; }
    public static SqlError NotSupported(string what) => new SqlError(50000, "stand-in SQL Server: " + what + " is not supported");
    public static SqlError InvalidObject(string name) => new SqlError(208, $"Invalid object name '{name}'.");
    public static SqlError InvalidColumn(string name) => new SqlError(207, $"Invalid column name '{name}'.");
}

public sealed class TypeInfo
{
    public string Name; public byte SystemTypeId; public int UserTypeId; public short MaxLength; public byte Precision; public byte Scale;
    public short OdbcType; public bool IsChar, IsUnicode, IsBinary, HasLength, HasPrecision, HasScale;
}

public sealed class SqlType
{
    public string Name;      // canonical lower-case base name (int, nvarchar, decimal, ...)
    public int Length;       // characters for character types, bytes for binary; -1 = max
    public byte Precision, Scale;

    static readonly Dictionary<string, TypeInfo> infos = new(StringComparer.OrdinalIgnoreCase);
    public static IEnumerable<TypeInfo> All => infos.Values.OrderBy(t => t.Name);
    static void Def(string name, byte sid, int uid, short maxLen, byte prec, byte scale, short odbc, string flags = "")
    {
        infos[name] = new TypeInfo
        {
            Name = name, SystemTypeId = sid, UserTypeId = uid, MaxLength = maxLen, Precision = prec, Scale = scale, OdbcType = odbc,
            IsChar = flags.Contains('c'), IsUnicode = flags.Contains('u'), IsBinary = flags.Contains('b'),
            HasLength = flags.Contains('l'), HasPrecision = flags.Contains('p'), HasScale = flags.Contains('s')
        };
    }
    static SqlType()
    {
        Def("image", 34, 34, 16, 0, 0, -4, "b"); Def("text", 35, 35, 16, 0, 0, -1, "c"); Def("uniqueidentifier", 36, 36, 16, 0, 0, -11);
        Def("date", 40, 40, 3, 10, 0, -9); Def("time", 41, 41, 5, 16, 7, -9, "s"); Def("datetime2", 42, 42, 8, 27, 7, -9, "s");
        Def("datetimeoffset", 43, 43, 10, 34, 7, -9, "s"); Def("tinyint", 48, 48, 1, 3, 0, -6); Def("smallint", 52, 52, 2, 5, 0, 5);
        Def("int", 56, 56, 4, 10, 0, 4); Def("smalldatetime", 58, 58, 4, 16, 0, 11); Def("real", 59, 59, 4, 24, 0, 7);
        Def("money", 60, 60, 8, 19, 4, 3); Def("datetime", 61, 61, 8, 23, 3, 11); Def("float", 62, 62, 8, 53, 0, 6);
        Def("sql_variant", 98, 98, 8016, 0, 0, -150); Def("ntext", 99, 99, 16, 0, 0, -10, "cu"); Def("bit", 104, 104, 1, 1, 0, -7);
        Def("decimal", 106, 106, 17, 38, 38, 3, "ps"); Def("numeric", 108, 108, 17, 38, 38, 2, "ps"); Def("smallmoney", 122, 122, 4, 10, 4, 3);
        Def("bigint", 127, 127, 8, 19, 0, -5); Def("hierarchyid", 240, 128, 892, 0, 0, -4); Def("geometry", 240, 129, -1, 0, 0, -4);
        Def("geography", 240, 130, -1, 0, 0, -4); Def("varbinary", 165, 165, 8000, 0, 0, -3, "bl"); Def("varchar", 167, 167, 8000, 0, 0, 12, "cl");
        Def("binary", 173, 173, 8000, 0, 0, -2, "bl"); Def("char", 175, 175, 8000, 0, 0, 1, "cl"); Def("timestamp", 189, 189, 8, 0, 0, -2, "b");
        Def("nvarchar", 231, 231, 8000, 0, 0, -9, "cul"); Def("nchar", 239, 239, 8000, 0, 0, -8, "cul"); Def("xml", 241, 241, -1, 0, 0, -152, "cu");
        Def("sysname", 231, 256, 256, 0, 0, -9, "cu");
    }
    public static TypeInfo Info(string name) => infos.TryGetValue(name, out var t) ? t : null;
    public TypeInfo TI => Info(Name) ?? infos["nvarchar"];

    public SqlType(string name, int length = 0, byte precision = 0, byte scale = 0)
    {
        Name = name.ToLowerInvariant(); Length = length; Precision = precision; Scale = scale;
        if (Name == "rowversion") Name = "timestamp";
        if (Name == "integer") Name = "int";
        if (Name == "dec") Name = "decimal";
        if (Name == "double precision") Name = "float";
        if (Name == "sysname") { Name = "nvarchar"; Length = 128; IsSysname = true; }
        var ti = Info(Name);
        if (ti == null) return;
        if (ti.HasPrecision && Precision == 0) { Precision = 18; }
        if (Name is "money") { Precision = 19; Scale = 4; }
        if (Name is "smallmoney") { Precision = 10; Scale = 4; }
        if (ti.HasLength && Length == 0) Length = 1;
        if (Name is "datetime2" or "time" && length == 0 && scale == 0) Scale = 7;
    }
    public bool IsSysname;
    public UserType Alias;   // declared with a user-defined alias type
    public static readonly SqlType Int = new("int"), BigInt = new("bigint"), Bit = new("bit"), Float = new("float"), DateTime = new("datetime"),
        NVarChar4000 = new("nvarchar", 4000), NVarCharMax = new("nvarchar", -1), SysName = new("sysname"), Variant = new("sql_variant"),
        VarBinaryMax = new("varbinary", -1), SmallInt = new("smallint"), TinyInt = new("tinyint");
    public static SqlType NVarChar(int n) => new("nvarchar", n);
    public static SqlType VarChar(int n) => new("varchar", n);

    public bool IsString => TI.IsChar;
    public bool IsBinary => TI.IsBinary || Name == "timestamp";
    public bool IsInteger => Name is "int" or "bigint" or "smallint" or "tinyint" or "bit";
    public bool IsNumeric => IsInteger || Name is "float" or "real" or "decimal" or "numeric" or "money" or "smallmoney";
    public bool IsDate => Name is "datetime" or "smalldatetime" or "date" or "time" or "datetime2" or "datetimeoffset";
    public bool IsMax => Length == -1 || Name is "text" or "ntext" or "image" or "xml";

    /// <summary>sys.columns.max_length: bytes, -1 for max.</summary>
    public short MaxLength
    {
        get
        {
            var ti = TI;
            if (ti.HasLength) return (short)(Length == -1 ? -1 : Length * (ti.IsUnicode ? 2 : 1));
            if (Name is "decimal" or "numeric") return (short)(Precision <= 9 ? 5 : Precision <= 19 ? 9 : Precision <= 28 ? 13 : 17);
            if (IsSysname) return 256;
            return ti.MaxLength;
        }
    }
    public byte CatalogPrecision => Name is "decimal" or "numeric" ? Precision : TI.Precision;
    public byte CatalogScale => Name is "decimal" or "numeric" or "datetime2" or "time" or "datetimeoffset" ? Scale : TI.Scale;
    public int UserTypeId => Alias?.Id ?? (IsSysname ? 256 : TI.UserTypeId);
    public string TypeName => IsSysname ? "sysname" : Name;

    /// <summary>Declaration text, as SQL Server prints it (nvarchar(50), decimal(18,2), varchar(max)).</summary>
    public string Decl
    {
        get
        {
            if (IsSysname) return "sysname";
            var ti = Info(Name);
            if (ti == null) return Name;
            if (ti.HasLength) return $"{Name}({(Length == -1 ? "max" : Length.ToString())})";
            if (ti.HasPrecision) return $"{Name}({Precision},{Scale})";
            if (Name is "datetime2" or "time" or "datetimeoffset" && Scale != 7) return $"{Name}({Scale})";
            return Name;
        }
    }
    public override string ToString() => Decl;

    /// <summary>Parses a declared type as stored in SQLite ("nvarchar(128)", "decimal(18,2)", "sysname").</summary>
    public static SqlType Parse(string decl)
    {
        if (string.IsNullOrEmpty(decl)) return null;
        decl = decl.Trim();
        int p = decl.IndexOf('(');
        string name = p < 0 ? decl : decl.Substring(0, p).Trim();
        if (name.Equals("sql_variant_blob", StringComparison.OrdinalIgnoreCase)) name = "sql_variant";
        if (name.Equals("xml_text", StringComparison.OrdinalIgnoreCase)) name = "xml";
        if (name.EndsWith("_max", StringComparison.OrdinalIgnoreCase) && p < 0) return new SqlType(name.Substring(0, name.Length - 4), -1);
        if (Info(name) == null && name != "rowversion") return null;
        int len = 0; byte prec = 0, scale = 0;
        if (p >= 0)
        {
            var args = decl.Substring(p + 1).TrimEnd(')').Split(',');
            var ti = Info(name);
            if (ti != null && ti.HasLength) len = args[0].Trim().Equals("max", StringComparison.OrdinalIgnoreCase) ? -1 : int.Parse(args[0]);
            else if (ti != null && ti.HasPrecision) { prec = byte.Parse(args[0]); if (args.Length > 1) scale = byte.Parse(args[1]); }
            else if (args.Length > 0 && byte.TryParse(args[0], out var s)) scale = s;
        }
        return new SqlType(name, len, prec, scale);
    }

    /// <summary>From a ScriptDom data type; user-defined alias types are resolved by the caller.</summary>
    public static SqlType From(DataTypeReference dt, Func<string, SqlType> udt = null)
    {
        if (dt is SqlDataTypeReference s)
        {
            string name = s.SqlDataTypeOption.ToString().ToLowerInvariant();
            if (name == "rowversion") name = "timestamp";
            int len = 0; byte prec = 0, scale = 0;
            var ti = Info(name);
            if (ti == null) throw SqlError.NotSupported("data type " + name);
            if (s.Parameters.Count > 0)
            {
                if (ti.HasLength) len = s.Parameters[0] is MaxLiteral ? -1 : int.Parse(s.Parameters[0].Value);
                else if (ti.HasPrecision) { prec = byte.Parse(s.Parameters[0].Value); if (s.Parameters.Count > 1) scale = byte.Parse(s.Parameters[1].Value); }
                else scale = byte.Parse(s.Parameters[0].Value);
            }
            else if (ti.HasLength) len = 1;
            if (ti.HasPrecision && s.Parameters.Count == 0) { prec = 18; scale = 0; }
            return new SqlType(name, len, prec, scale);
        }
        if (dt is UserDataTypeReference u)
        {
            string name = u.Name.BaseIdentifier.Value;
            if (name.Equals("sysname", StringComparison.OrdinalIgnoreCase)) return SysName;
            if (Info(name) != null) return new SqlType(name);
            var r = udt?.Invoke(name);
            if (r != null) return r;
            throw new SqlError(2715, $"Column, parameter, or variable #1: Cannot find data type {name}.");
        }
        if (dt is XmlDataTypeReference) return new SqlType("xml");
        throw SqlError.NotSupported("data type " + dt.GetType().Name);
    }

    // ---------------- value conversion ----------------
    public static readonly System.DateTime Epoch = new(1900, 1, 1);
    public static string FormatDate(System.DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
    static readonly string[] dateFormats = {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss",
        "yyyy-MM-ddTHH:mm:ss", "MM/dd/yyyy", "M/d/yyyy", "M/d/yyyy H:mm:ss", "MM/dd/yyyy HH:mm:ss", "MMM d yyyy h:mmtt", "MMM d yyyy", "d MMM yyyy", "HH:mm:ss", "HH:mm:ss.FFFFFFF" };
    public static bool TryParseDate(string s, out System.DateTime d)
    {
        s = s.Trim();
        while (s.Contains("  ")) s = s.Replace("  ", " ");
        return System.DateTime.TryParseExact(s, dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d)
            || System.DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d);
    }
    public static string ValueTypeName(object v) => v switch { long => "int", double => "float", byte[] => "varbinary", _ => "varchar" };
    static SqlError ConvFail(object v, SqlType t) => new SqlError(245, $"Conversion failed when converting the {ValueTypeName(v)} value '{Str(v)}' to data type {t.Name}.");

    /// <summary>Text form of a storage value, as CONVERT(nvarchar, v) gives it for the common cases.</summary>
    public static string Str(object v) => v switch
    {
        null => null,
        string s => s,
        long l => l.ToString(CultureInfo.InvariantCulture),
        double d => FormatFloat(d),
        byte[] b => Encoding.Unicode.GetString(b),
        _ => System.Convert.ToString(v, CultureInfo.InvariantCulture)
    };
    public static string FormatFloat(double d)
    {
        if (d == Math.Floor(d) && Math.Abs(d) < 1e15) return d.ToString("0", CultureInfo.InvariantCulture);
        return d.ToString("R", CultureInfo.InvariantCulture);
    }

    /// <summary>Normalises a client or computed value to the SQLite storage form.</summary>
    public static object ToStorage(object v) => v switch
    {
        null or DBNull => null,
        bool b => b ? 1L : 0L,
        byte or sbyte or short or ushort or int or uint or long => System.Convert.ToInt64(v),
        ulong u => (long)u,
        float f => (double)f,
        double d => d,
        decimal m => m == decimal.Truncate(m) && Math.Abs(m) < long.MaxValue ? (object)(long)m : (double)m,
        System.DateTime dt => FormatDate(dt),
        DateTimeOffset dto => FormatDate(dto.DateTime),
        TimeSpan ts => ts.ToString(@"hh\:mm\:ss\.fffffff"),
        Guid g => g.ToString().ToUpperInvariant(),
        string s => s,
        byte[] b => b,
        char c => c.ToString(),
        _ => System.Convert.ToString(v, CultureInfo.InvariantCulture)
    };

    /// <summary>Assignment to a column (INSERT/UPDATE): like CAST, but a value too long for the column is an error.</summary>
    public object Assign(object v)
    {
        if (v != null && !IsMax && Length > 0)
        {
            int len = v is byte[] b ? b.Length : IsString ? (Str(v) ?? "").TrimEnd(' ').Length : 0;
            if (len > Length) throw new SqlError(8152, "String or binary data would be truncated.");
        }
        return Convert(v);
    }

    /// <summary>CAST(v AS t): returns the storage value, or throws SQL Server's conversion error.</summary>
    public object Convert(object v, int style = -1)
    {
        if (v == null) return null;
        switch (Name)
        {
            case "bit":
                if (v is long bl) return bl != 0 ? 1L : 0L;
                if (v is double bd) return bd != 0 ? 1L : 0L;
                if (v is string bs)
                {
                    bs = bs.Trim();
                    if (bs.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1L;
                    if (bs.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0L;
                    if (long.TryParse(bs, out var bn)) return bn != 0 ? 1L : 0L;
                }
                throw ConvFail(v, this);
            case "tinyint": case "smallint": case "int": case "bigint":
                {
                    long r;
                    if (v is long l) r = l;
                    else if (v is double d) r = (long)Math.Truncate(d);
                    else if (v is string s)
                    {
                        s = s.Trim();
                        if (s.Length == 0) r = 0;
                        else if (!long.TryParse(s, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out r)) throw ConvFail(v, this);
                    }
                    else if (v is byte[] b) { r = 0; foreach (var x in b) r = (r << 8) | x; }
                    else throw ConvFail(v, this);
                    long min = Name switch { "tinyint" => 0, "smallint" => short.MinValue, "int" => int.MinValue, _ => long.MinValue };
                    long max = Name switch { "tinyint" => 255, "smallint" => short.MaxValue, "int" => int.MaxValue, _ => long.MaxValue };
                    if (r < min || r > max) throw new SqlError(8115, $"Arithmetic overflow error converting expression to data type {Name}.");
                    return r;
                }
            case "float": case "real": case "decimal": case "numeric": case "money": case "smallmoney":
                {
                    double d;
                    if (v is long l) d = l;
                    else if (v is double dd) d = dd;
                    else if (v is string s)
                    {
                        if (!double.TryParse(s.Trim().TrimStart('$'), NumberStyles.Float, CultureInfo.InvariantCulture, out d))
                            throw new SqlError(8114, $"Error converting data type {ValueTypeName(v)} to {Name}.");
                    }
                    else throw ConvFail(v, this);
                    if (Name is "decimal" or "numeric" or "money" or "smallmoney")
                    {
                        d = Math.Round(d, Scale, MidpointRounding.AwayFromZero);
                        if (Precision > 0 && Math.Abs(d) >= Math.Pow(10, Precision - Scale)) throw new SqlError(8115, $"Arithmetic overflow error converting {ValueTypeName(v)} to data type {Name}.");
                        if (Scale == 0 && Math.Abs(d) < 9e15) return (long)d;
                    }
                    if (Name == "real") d = (float)d;
                    return d;
                }
            case "datetime": case "smalldatetime": case "date": case "datetime2": case "datetimeoffset": case "time":
                {
                    System.DateTime dt;
                    if (v is string s) { if (!TryParseDate(s, out dt)) throw new SqlError(241, "Conversion failed when converting date and/or time from character string."); }
                    else if (v is long l) dt = Epoch.AddDays(l);
                    else if (v is double d) dt = Epoch.AddDays(d);
                    else throw ConvFail(v, this);
                    if (Name == "date") return dt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                    if (Name == "time") return dt.ToString("HH:mm:ss.fffffff", CultureInfo.InvariantCulture);
                    if (Name == "smalldatetime") dt = new System.DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0);
                    if (Name == "datetime2") return dt.ToString("yyyy-MM-dd HH:mm:ss.fffffff", CultureInfo.InvariantCulture);
                    return FormatDate(dt);
                }
            case "uniqueidentifier":
                {
                    if (v is string s && Guid.TryParse(s.Trim(), out var g)) return g.ToString().ToUpperInvariant();
                    if (v is byte[] b && b.Length == 16) return new Guid(b).ToString().ToUpperInvariant();
                    throw new SqlError(8169, "Conversion failed when converting from a character string to uniqueidentifier.");
                }
            case "varbinary": case "binary": case "image": case "timestamp":
                {
                    byte[] r = v switch
                    {
                        byte[] b => b,
                        string s => Encoding.Latin1.GetBytes(s),
                        long l => BitConverter.GetBytes((int)l).Reverse().ToArray(),
                        _ => throw ConvFail(v, this)
                    };
                    if (Length > 0 && r.Length > Length) r = r.Take(Length).ToArray();
                    if (Name == "binary" && r.Length < Length) r = r.Concat(new byte[Length - r.Length]).ToArray();
                    return r;
                }
            case "sql_variant":
                return v;
            default:
                {
                    string s = v is string vs ? vs : v is byte[] vb ? Encoding.Latin1.GetString(vb) : Str(v);
                    if (v is double dd && style < 0) s = FormatFloat(dd);
                    if (Length > 0 && s.Length > Length)
                    {
                        if (v is long or double) return "*";
                        s = s.Substring(0, Length);
                    }
                    if (Name is "char" or "nchar" && Length > 0 && s.Length < Length) s = s.PadRight(Length);
                    return s;
                }
        }
    }

    /// <summary>Type of a value when no declared type is known.</summary>
    public static SqlType OfValue(object v) => v switch
    {
        long l => l > int.MaxValue || l < int.MinValue ? BigInt : Int,
        double => Float,
        byte[] => VarBinaryMax,
        string s => s.Length > 4000 ? NVarCharMax : NVarChar4000,
        _ => null
    };
}
