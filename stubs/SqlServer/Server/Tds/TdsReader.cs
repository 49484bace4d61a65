// SQL Server stand-in: reads the data of client messages (login, RPC parameters, bulk rows).
using System;
using System.IO;
using System.Numerics;
using System.Text;
using SqlServerStandIn.Engine;

namespace SqlServerStandIn.Tds
{
    /// <summary>The type of a value that the client sends, as its TYPE_INFO describes it.</summary>
    internal sealed class WireType
    {
        public byte Token;
        public int Length;
        public byte Precision;
        public byte Scale;
        public Encoding Encoding;
        public bool Plp;
        public SqlType SqlType;
    }

    internal sealed class TdsReader
    {
        private readonly byte[] data;
        public int Position;

        public TdsReader(byte[] data, int position = 0)
        {
            this.data = data;
            Position = position;
        }

        public bool AtEnd => Position >= data.Length;
        public byte Peek() => data[Position];
        public byte Byte() => data[Position++];
        public ushort UShort() { var v = BitConverter.ToUInt16(data, Position); Position += 2; return v; }
        public int Int() { var v = BitConverter.ToInt32(data, Position); Position += 4; return v; }
        public uint UInt() { var v = BitConverter.ToUInt32(data, Position); Position += 4; return v; }
        public long Long() { var v = BitConverter.ToInt64(data, Position); Position += 8; return v; }

        public byte[] Bytes(int count)
        {
            var b = new byte[count];
            Buffer.BlockCopy(data, Position, b, 0, count);
            Position += count;
            return b;
        }

        public string Unicode(int chars)
        {
            var s = Encoding.Unicode.GetString(data, Position, chars * 2);
            Position += chars * 2;
            return s;
        }

        public string BVarChar() => Unicode(Byte());
        public string UsVarChar() => Unicode(UShort());

        /// <summary>Skips ALL_HEADERS and returns the transaction descriptor it carries (0 when none).</summary>
        public long AllHeaders()
        {
            int start = Position;
            int total = Int();
            long descriptor = 0;
            while (Position < start + total)
            {
                int headerStart = Position;
                int length = Int();
                int type = UShort();
                if (type == 2)
                {
                    descriptor = Long();
                }
                Position = headerStart + length;
            }
            Position = start + total;
            return descriptor;
        }

        public WireType TypeInfo()
        {
            var t = new WireType { Token = Byte() };
            switch (t.Token)
            {
                case 0x1F: t.SqlType = SqlType.Int; break; // NULLTYPE
                case 0x30: t.Length = 1; t.SqlType = new SqlType(SqlTypeKind.TinyInt); break;
                case 0x32: t.Length = 1; t.SqlType = SqlType.Bit; break;
                case 0x34: t.Length = 2; t.SqlType = SqlType.SmallInt; break;
                case 0x38: t.Length = 4; t.SqlType = SqlType.Int; break;
                case 0x7F: t.Length = 8; t.SqlType = SqlType.BigInt; break;
                case 0x3A: t.Length = 4; t.SqlType = new SqlType(SqlTypeKind.SmallDateTime); break;
                case 0x3B: t.Length = 4; t.SqlType = new SqlType(SqlTypeKind.Real); break;
                case 0x3C: t.Length = 8; t.SqlType = new SqlType(SqlTypeKind.Money); break;
                case 0x3D: t.Length = 8; t.SqlType = SqlType.DateTime; break;
                case 0x3E: t.Length = 8; t.SqlType = SqlType.Float; break;
                case 0x7A: t.Length = 4; t.SqlType = new SqlType(SqlTypeKind.SmallMoney); break;
                case 0x24: t.Length = Byte(); t.SqlType = SqlType.Guid; break;
                case 0x26:
                    t.Length = Byte();
                    t.SqlType = t.Length == 1 ? new SqlType(SqlTypeKind.TinyInt) : t.Length == 2 ? SqlType.SmallInt : t.Length == 8 ? SqlType.BigInt : SqlType.Int;
                    break;
                case 0x68: t.Length = Byte(); t.SqlType = SqlType.Bit; break;
                case 0x6D: t.Length = Byte(); t.SqlType = t.Length == 4 ? new SqlType(SqlTypeKind.Real) : SqlType.Float; break;
                case 0x6E: t.Length = Byte(); t.SqlType = new SqlType(t.Length == 4 ? SqlTypeKind.SmallMoney : SqlTypeKind.Money); break;
                case 0x6F: t.Length = Byte(); t.SqlType = t.Length == 4 ? new SqlType(SqlTypeKind.SmallDateTime) : SqlType.DateTime; break;
                case 0x37:
                case 0x3F:
                case 0x6A:
                case 0x6C:
                    t.Length = Byte();
                    t.Precision = Byte();
                    t.Scale = Byte();
                    t.SqlType = new SqlType(SqlTypeKind.Decimal, 0, t.Precision, t.Scale);
                    break;
                case 0x28: t.SqlType = new SqlType(SqlTypeKind.Date); break;
                case 0x29: t.Scale = Byte(); t.SqlType = new SqlType(SqlTypeKind.Time); break;
                case 0x2A: t.Scale = Byte(); t.SqlType = new SqlType(SqlTypeKind.DateTime2); break;
                case 0x2B: t.Scale = Byte(); t.SqlType = new SqlType(SqlTypeKind.DateTimeOffset); break;
                case 0x2F:
                case 0x27:
                    t.Length = Byte();
                    t.Encoding = CollationEncoding(Bytes(5));
                    t.SqlType = new SqlType(t.Token == 0x2F ? SqlTypeKind.Char : SqlTypeKind.VarChar, t.Length);
                    break;
                case 0x2D:
                case 0x25:
                    t.Length = Byte();
                    t.SqlType = new SqlType(t.Token == 0x2D ? SqlTypeKind.Binary : SqlTypeKind.VarBinary, t.Length);
                    break;
                case 0xA5:
                case 0xAD:
                    t.Length = UShort();
                    t.Plp = t.Length == 0xFFFF;
                    t.SqlType = new SqlType(t.Token == 0xAD ? SqlTypeKind.Binary : SqlTypeKind.VarBinary, t.Plp ? -1 : t.Length);
                    break;
                case 0xA7:
                case 0xAF:
                    t.Length = UShort();
                    t.Plp = t.Length == 0xFFFF;
                    t.Encoding = CollationEncoding(Bytes(5));
                    t.SqlType = new SqlType(t.Token == 0xAF ? SqlTypeKind.Char : SqlTypeKind.VarChar, t.Plp ? -1 : t.Length);
                    break;
                case 0xE7:
                case 0xEF:
                    t.Length = UShort();
                    t.Plp = t.Length == 0xFFFF;
                    Bytes(5);
                    t.Encoding = Encoding.Unicode;
                    t.SqlType = new SqlType(t.Token == 0xEF ? SqlTypeKind.NChar : SqlTypeKind.NVarChar, t.Plp ? -1 : t.Length / 2);
                    break;
                case 0x23:
                case 0x63:
                    t.Length = Int();
                    t.Encoding = CollationEncoding(Bytes(5));
                    if (t.Token == 0x63)
                    {
                        t.Encoding = Encoding.Unicode;
                    }
                    t.SqlType = new SqlType(t.Token == 0x63 ? SqlTypeKind.NText : SqlTypeKind.Text, -1);
                    break;
                case 0x22:
                    t.Length = Int();
                    t.SqlType = new SqlType(SqlTypeKind.Image, -1);
                    break;
                case 0xF1:
                    if (Byte() != 0)
                    {
                        BVarChar();
                        BVarChar();
                        UsVarChar();
                    }
                    t.Plp = true;
                    t.Encoding = Encoding.Unicode;
                    t.SqlType = new SqlType(SqlTypeKind.Xml, -1);
                    break;
                default:
                    // Type tokens not handled above, such as sql_variant (0x62), user-defined
                    // types (0xF0) and table-valued parameters (0xF3), raise NotSupportedException
                    // here, while SQL Server accepts them as parameter types.
                    throw new NotSupportedException("TDS data type 0x" + t.Token.ToString("X2") + " is not supported by the stand-in.");
            }
            return t;
        }

        public static Encoding CollationEncoding(byte[] collation)
        {
            int lcid = collation[0] | (collation[1] << 8) | ((collation[2] & 0x0F) << 16);
            if ((collation[3] & 0x04) != 0)
            {
                return Encoding.UTF8;
            }
            // Any nonzero sort id gives code page 1252 in this stub, whereas in TDS a sort id
            // selects its own code page, which is not always 1252.
            if (collation[4] != 0)
            {
                return Encoding.GetEncoding(1252);
            }
            try
            {
                int codePage = System.Globalization.CultureInfo.GetCultureInfo(lcid).TextInfo.ANSICodePage;
                return Encoding.GetEncoding(codePage);
            }
            catch (Exception)
            {
                return Encoding.GetEncoding(936);
            }
        }

        /// <summary>Reads one value of the given type (RPC parameters and bulk rows use the same form).</summary>
        public object Value(WireType t)
        {
            switch (t.Token)
            {
                case 0x1F: return null;
                case 0x30: return Byte();
                case 0x32: return Byte() != 0;
                case 0x34: return (short)UShort();
                case 0x38: return Int();
                case 0x7F: return Long();
                case 0x3A: return SmallDateTime();
                case 0x3B: return BitConverter.ToSingle(Bytes(4), 0);
                case 0x3C: return Money(8);
                case 0x3D: return DateTimeValue();
                case 0x3E: return BitConverter.ToDouble(Bytes(8), 0);
                case 0x7A: return Money(4);
            }
            if (t.Plp)
            {
                byte[] bytes = PlpBytes();
                return bytes == null ? null : Decode(t, bytes);
            }
            int length;
            switch (t.Token)
            {
                case 0xA5: case 0xAD: case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                    length = UShort();
                    if (length == 0xFFFF) return null;
                    return Decode(t, Bytes(length));
                case 0x23: case 0x63: case 0x22:
                    {
                        // In bulk rows a text pointer comes first; in RPC parameters only the length.
                        length = Int();
                        if (length == -1) return null;
                        return Decode(t, Bytes(length));
                    }
            }
            length = Byte();
            if (length == 0 && t.Token != 0x2F && t.Token != 0x27 && t.Token != 0x2D && t.Token != 0x25)
            {
                return null;
            }
            switch (t.Token)
            {
                case 0x24: return new Guid(Bytes(16));
                case 0x26:
                    switch (length)
                    {
                        case 1: return Byte();
                        case 2: return (short)UShort();
                        case 4: return Int();
                        default: return Long();
                    }
                case 0x68: return Byte() != 0;
                case 0x6D: return length == 4 ? (object)BitConverter.ToSingle(Bytes(4), 0) : BitConverter.ToDouble(Bytes(8), 0);
                case 0x6E: return Money(length);
                case 0x6F: return length == 4 ? SmallDateTime() : DateTimeValue();
                case 0x37: case 0x3F: case 0x6A: case 0x6C:
                    {
                        bool positive = Byte() == 1;
                        var magnitude = new BigInteger(Bytes(length - 1), isUnsigned: true);
                        // SQL Server allows decimal precision up to 38 digits, but this conversion
                        // to .NET decimal throws OverflowException once the unscaled magnitude
                        // exceeds decimal.MaxValue, about 7.9 × 10^28, so larger values sent by
                        // the client are rejected here.
                        decimal d = (decimal)magnitude;
                        d /= (decimal)BigInteger.Pow(10, t.Scale);
                        return positive ? d : -d;
                    }
                case 0x28: return DateOnlyValue(Bytes(3), 0);
                case 0x29: return new TimeSpan(TimeTicks(length, t.Scale));
                case 0x2A:
                    {
                        long ticks = TimeTicks(length - 3, t.Scale);
                        return DateOnlyValue(Bytes(3), 0).AddTicks(ticks);
                    }
                case 0x2B:
                    {
                        long ticks = TimeTicks(length - 5, t.Scale);
                        DateTime utc = DateOnlyValue(Bytes(3), 0).AddTicks(ticks);
                        int offset = (short)UShort();
                        return new DateTimeOffset(utc.AddMinutes(offset).Ticks, TimeSpan.FromMinutes(offset));
                    }
                case 0x2F: case 0x27: case 0x2D: case 0x25:
                    if (length == 0xFF) return null;
                    return Decode(t, Bytes(length));
            }
            throw new NotSupportedException("TDS data type 0x" + t.Token.ToString("X2"));
        }

        private static object Decode(WireType t, byte[] bytes)
        {
            if (t.Encoding != null)
            {
                return t.Encoding.GetString(bytes);
            }
            return bytes;
        }

        private byte[] PlpBytes()
        {
            long total = Long();
            if (total == -1)
            {
                return null;
            }
            var ms = new MemoryStream();
            while (true)
            {
                int chunk = Int();
                if (chunk == 0)
                {
                    break;
                }
                ms.Write(data, Position, chunk);
                Position += chunk;
            }
            return ms.ToArray();
        }

        private decimal Money(int length)
        {
            long v = length == 4 ? Int() : ((long)Int() << 32) | UInt();
            return v / 10000m;
        }

        private DateTime DateTimeValue()
        {
            int days = Int();
            uint ticks = UInt();
            return new DateTime(1900, 1, 1).AddDays(days).AddTicks((long)Math.Round(ticks * (TimeSpan.TicksPerSecond / 300.0)));
        }

        private DateTime SmallDateTime()
        {
            int days = UShort();
            int minutes = UShort();
            return new DateTime(1900, 1, 1).AddDays(days).AddMinutes(minutes);
        }

        private static DateTime DateOnlyValue(byte[] b, int offset)
        {
            int days = b[offset] | (b[offset + 1] << 8) | (b[offset + 2] << 16);
            return DateTime.MinValue.AddDays(days);
        }

        private long TimeTicks(int length, int scale)
        {
            long v = 0;
            for (int i = 0; i < length; i++)
            {
                v |= (long)Byte() << (8 * i);
            }
            for (int i = scale; i < 7; i++)
            {
                v *= 10;
            }
            return v;
        }
    }
}
