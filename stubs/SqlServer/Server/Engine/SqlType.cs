// SQL Server stand-in: the T-SQL data types, as columns, variables and parameters declare them.
using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace SqlServerStandIn.Engine
{
    internal enum SqlTypeKind
    {
        Int, BigInt, SmallInt, TinyInt, Bit, Decimal, Money, SmallMoney, Float, Real,
        DateTime, SmallDateTime, Date, Time, DateTime2, DateTimeOffset,
        Char, VarChar, NChar, NVarChar, Text, NText, Xml, SysName,
        UniqueIdentifier, Binary, VarBinary, Image, Timestamp, SqlVariant
    }

    /// <summary>A T-SQL type: kind, length (-1 for max) and precision/scale.</summary>
    internal sealed class SqlType
    {
        public readonly SqlTypeKind Kind;
        public readonly int Length;
        public readonly byte Precision;
        public readonly byte Scale;

        public SqlType(SqlTypeKind kind, int length = 0, byte precision = 0, byte scale = 0)
        {
            Kind = kind;
            Length = length;
            Precision = precision;
            Scale = scale;
        }

        public static readonly SqlType Int = new SqlType(SqlTypeKind.Int);
        public static readonly SqlType BigInt = new SqlType(SqlTypeKind.BigInt);
        public static readonly SqlType SmallInt = new SqlType(SqlTypeKind.SmallInt);
        public static readonly SqlType Bit = new SqlType(SqlTypeKind.Bit);
        public static readonly SqlType Float = new SqlType(SqlTypeKind.Float);
        public static readonly SqlType DateTime = new SqlType(SqlTypeKind.DateTime);
        public static readonly SqlType NVarCharMax = new SqlType(SqlTypeKind.NVarChar, -1);
        public static readonly SqlType NVarChar4000 = new SqlType(SqlTypeKind.NVarChar, 4000);
        public static readonly SqlType VarBinaryMax = new SqlType(SqlTypeKind.VarBinary, -1);
        public static readonly SqlType Guid = new SqlType(SqlTypeKind.UniqueIdentifier);
        public static readonly SqlType Identity = new SqlType(SqlTypeKind.Decimal, 0, 38, 0);

        public bool IsString => Kind == SqlTypeKind.Char || Kind == SqlTypeKind.VarChar || Kind == SqlTypeKind.NChar || Kind == SqlTypeKind.NVarChar
            || Kind == SqlTypeKind.Text || Kind == SqlTypeKind.NText || Kind == SqlTypeKind.Xml || Kind == SqlTypeKind.SysName;
        public bool IsBinary => Kind == SqlTypeKind.Binary || Kind == SqlTypeKind.VarBinary || Kind == SqlTypeKind.Image || Kind == SqlTypeKind.Timestamp;
        public bool IsDate => Kind == SqlTypeKind.DateTime || Kind == SqlTypeKind.SmallDateTime || Kind == SqlTypeKind.Date || Kind == SqlTypeKind.DateTime2 || Kind == SqlTypeKind.DateTimeOffset;
        public bool IsInteger => Kind == SqlTypeKind.Int || Kind == SqlTypeKind.BigInt || Kind == SqlTypeKind.SmallInt || Kind == SqlTypeKind.TinyInt;
        public bool IsExactNumeric => Kind == SqlTypeKind.Decimal || Kind == SqlTypeKind.Money || Kind == SqlTypeKind.SmallMoney;

        /// <summary>The PostgreSQL type that stores this one.</summary>
        public string PgType
        {
            get
            {
                switch (Kind)
                {
                    case SqlTypeKind.Int: return "integer";
                    case SqlTypeKind.BigInt: return "bigint";
                    case SqlTypeKind.SmallInt:
                    case SqlTypeKind.TinyInt:
                    // Storing tinyint and bit as smallint lets a column hold values SQL Server
                    // rejects or converts. A tinyint column here accepts negatives and values
                    // above 255, and a bit column keeps values other than 0 and 1 instead of
                    // turning nonzero into 1.
                    case SqlTypeKind.Bit: return "smallint";
                    case SqlTypeKind.Decimal: return "numeric(" + Precision + "," + Scale + ")";
                    case SqlTypeKind.Money: return "numeric(19,4)";
                    case SqlTypeKind.SmallMoney: return "numeric(10,4)";
                    case SqlTypeKind.Float: return "double precision";
                    case SqlTypeKind.Real: return "real";
                    case SqlTypeKind.DateTime:
                    // A datetime2 keeps only milliseconds here. SQL Server's datetime2 defaults to
                    // seven fractional digits (100 ns).
                    case SqlTypeKind.DateTime2: return "timestamp(3)";
                    case SqlTypeKind.SmallDateTime: return "timestamp(0)";
                    case SqlTypeKind.Date: return "date";
                    case SqlTypeKind.Time: return "time";
                    // A timestamptz stores a UTC instant without its offset, so the time-zone
                    // offset that a SQL Server datetimeoffset keeps is lost.
                    case SqlTypeKind.DateTimeOffset: return "timestamptz";
                    case SqlTypeKind.UniqueIdentifier: return "uuid";
                    case SqlTypeKind.Binary:
                    case SqlTypeKind.VarBinary:
                    case SqlTypeKind.Image:
                    case SqlTypeKind.Timestamp: return "bytea";
                    default: return "citext";
                }
            }
        }

        private static readonly Regex Pattern = new Regex(@"^\s*\[?(?<name>[a-z_0-9 ]+?)\]?\s*(\(\s*(?<a>max|-?\d+)\s*(,\s*(?<b>\d+)\s*)?\))?\s*$", RegexOptions.IgnoreCase);

        /// <summary>Reads a type as T-SQL writes it, e.g. "nvarchar(50)", "decimal(18, 2)", "int"; null if unknown.</summary>
        public static SqlType Parse(string text)
        {
            var m = Pattern.Match(text ?? "");
            if (!m.Success)
            {
                return null;
            }
            string name = m.Groups["name"].Value.Trim().ToLowerInvariant();
            string a = m.Groups["a"].Success ? m.Groups["a"].Value.ToLowerInvariant() : null;
            string b = m.Groups["b"].Success ? m.Groups["b"].Value : null;
            int length = a == null ? 1 : a == "max" ? -1 : int.Parse(a, CultureInfo.InvariantCulture);
            switch (name)
            {
                case "int": case "integer": return Int;
                case "bigint": return BigInt;
                case "smallint": return SmallInt;
                case "tinyint": return new SqlType(SqlTypeKind.TinyInt);
                case "bit": return Bit;
                case "decimal": case "numeric": case "dec":
                    return new SqlType(SqlTypeKind.Decimal, 0, (byte)(a == null ? 18 : length), (byte)(b == null ? 0 : int.Parse(b, CultureInfo.InvariantCulture)));
                case "money": return new SqlType(SqlTypeKind.Money);
                case "smallmoney": return new SqlType(SqlTypeKind.SmallMoney);
                case "float": return a != null && length <= 24 ? new SqlType(SqlTypeKind.Real) : Float;
                case "double precision": return Float;
                case "real": return new SqlType(SqlTypeKind.Real);
                case "datetime": return DateTime;
                case "smalldatetime": return new SqlType(SqlTypeKind.SmallDateTime);
                case "date": return new SqlType(SqlTypeKind.Date);
                // The precision in the parentheses, as in time(0), datetime2(7) or
                // datetimeoffset(3), is read into length but not used for these types. SQL Server
                // uses it as the number of fractional-second digits.
                case "time": return new SqlType(SqlTypeKind.Time);
                case "datetime2": return new SqlType(SqlTypeKind.DateTime2);
                case "datetimeoffset": return new SqlType(SqlTypeKind.DateTimeOffset);
                case "char": case "character": return new SqlType(SqlTypeKind.Char, length);
                case "varchar": case "char varying": case "character varying": return new SqlType(SqlTypeKind.VarChar, a == null ? 1 : length);
                case "nchar": case "national char": case "national character": return new SqlType(SqlTypeKind.NChar, length);
                case "nvarchar": case "national char varying": case "national character varying": return new SqlType(SqlTypeKind.NVarChar, a == null ? 1 : length);
                case "text": return new SqlType(SqlTypeKind.Text, -1);
                case "ntext": return new SqlType(SqlTypeKind.NText, -1);
                case "xml": return new SqlType(SqlTypeKind.Xml, -1);
                case "sysname": return new SqlType(SqlTypeKind.SysName, 128);
                case "uniqueidentifier": return Guid;
                case "binary": return new SqlType(SqlTypeKind.Binary, length);
                case "varbinary": case "binary varying": return new SqlType(SqlTypeKind.VarBinary, a == null ? 1 : length);
                case "image": return new SqlType(SqlTypeKind.Image, -1);
                case "timestamp": case "rowversion": return new SqlType(SqlTypeKind.Timestamp, 8);
                case "sql_variant": return new SqlType(SqlTypeKind.SqlVariant);
                default: return null;
            }
        }

        public override string ToString()
        {
            string name = Kind.ToString().ToLowerInvariant();
            switch (Kind)
            {
                case SqlTypeKind.Decimal: return "decimal(" + Precision + "," + Scale + ")";
                case SqlTypeKind.Char:
                case SqlTypeKind.VarChar:
                case SqlTypeKind.NChar:
                case SqlTypeKind.NVarChar:
                case SqlTypeKind.Binary:
                case SqlTypeKind.VarBinary:
                    return name + "(" + (Length < 0 ? "max" : Length.ToString(CultureInfo.InvariantCulture)) + ")";
                default: return name;
            }
        }

        /// <summary>The type of a PostgreSQL result column that has no T-SQL declaration behind it.</summary>
        public static SqlType FromPg(string pgTypeName, int precision, int scale)
        {
            switch (pgTypeName)
            {
                case "integer": case "int4": case "oid": return Int;
                case "bigint": case "int8": return BigInt;
                case "smallint": case "int2": return SmallInt;
                case "boolean": case "bool": return Bit;
                case "numeric":
                    return precision > 0 ? new SqlType(SqlTypeKind.Decimal, 0, (byte)Math.Min(precision, 38), (byte)Math.Max(scale, 0)) : new SqlType(SqlTypeKind.Decimal, 0, 38, 255);
                case "double precision": case "float8": return Float;
                case "real": case "float4": return new SqlType(SqlTypeKind.Real);
                case "timestamp without time zone": case "timestamp": return DateTime;
                case "timestamp with time zone": case "timestamptz": return new SqlType(SqlTypeKind.DateTimeOffset);
                case "date": return new SqlType(SqlTypeKind.Date);
                case "time without time zone": case "time": case "interval": return new SqlType(SqlTypeKind.Time);
                case "uuid": return Guid;
                case "bytea": return VarBinaryMax;
                default: return NVarCharMax;
            }
        }
    }
}
