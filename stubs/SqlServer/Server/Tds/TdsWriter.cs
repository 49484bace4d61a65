// SQL Server stand-in: writes the tokens of a TDS 7.4 reply (results, messages, environment changes).
using System;
using System.Collections.Generic;
using System.IO;
using System.Numerics;
using System.Text;
using SqlServerStandIn.Engine;

namespace SqlServerStandIn.Tds
{
    internal static class Done
    {
        public const ushort Final = 0x00;
        public const ushort More = 0x01;
        public const ushort Error = 0x02;
        public const ushort Count = 0x10;
        public const ushort Attention = 0x20;
    }

    /// <summary>Collects one reply; full packets go out as the reply grows, the rest at <see cref="End"/>.</summary>
    internal sealed class TdsWriter
    {
        /// <summary>Chinese_PRC_CI_AS: LCID 2052, case, kana and width insensitive.</summary>
        public static readonly byte[] Collation = { 0x04, 0x08, 0xD0, 0x00, 0x00 };

        private readonly TdsChannel channel;
        private MemoryStream buffer = new MemoryStream();
        private byte packetId = 1;
        private readonly byte[] scratch = new byte[16];

        public TdsWriter(TdsChannel channel)
        {
            this.channel = channel;
        }

        public void Byte(byte value) => buffer.WriteByte(value);
        public void UShort(int value) { buffer.WriteByte((byte)value); buffer.WriteByte((byte)(value >> 8)); }
        public void Int(int value) { BitConverter.TryWriteBytes(scratch, value); buffer.Write(scratch, 0, 4); }
        public void Long(long value) { BitConverter.TryWriteBytes(scratch, value); buffer.Write(scratch, 0, 8); }
        public void Bytes(byte[] value) => buffer.Write(value, 0, value.Length);

        public void BVarChar(string value)
        {
            value ??= "";
            Byte((byte)value.Length);
            Bytes(Encoding.Unicode.GetBytes(value));
        }

        public void UsVarChar(string value)
        {
            value ??= "";
            UShort(value.Length);
            Bytes(Encoding.Unicode.GetBytes(value));
        }

        /// <summary>Sends the packets that are full so far (the reply is not over).</summary>
        public void FlushFull()
        {
            int max = channel.PacketSize - 8;
            if (buffer.Length < max * 4)
            {
                return;
            }
            var data = buffer.GetBuffer();
            int count = (int)buffer.Length;
            int offset = 0;
            while (count - offset > max)
            {
                channel.WritePacket(PacketType.Reply, data, offset, max, false, packetId++);
                offset += max;
            }
            var rest = new MemoryStream();
            rest.Write(data, offset, count - offset);
            buffer = rest;
        }

        /// <summary>Sends the rest of the reply with the end-of-message bit.</summary>
        public void End()
        {
            int max = channel.PacketSize - 8;
            var data = buffer.GetBuffer();
            int count = (int)buffer.Length;
            int offset = 0;
            do
            {
                int chunk = Math.Min(max, count - offset);
                bool last = offset + chunk >= count;
                channel.WritePacket(PacketType.Reply, data, offset, chunk, last, packetId++);
                offset += chunk;
            }
            while (offset < count);
            buffer = new MemoryStream();
            packetId = 1;
        }

        // ---- tokens ----

        public void EnvChange(byte type, string newValue, string oldValue)
        {
            var body = new MemoryStream();
            body.WriteByte(type);
            WriteBVarChar(body, newValue);
            WriteBVarChar(body, oldValue);
            Byte(0xE3);
            UShort((int)body.Length);
            Bytes(body.ToArray());
        }

        public void EnvChangeBinary(byte type, byte[] newValue, byte[] oldValue)
        {
            newValue ??= Array.Empty<byte>();
            oldValue ??= Array.Empty<byte>();
            Byte(0xE3);
            UShort(3 + newValue.Length + oldValue.Length);
            Byte(type);
            Byte((byte)newValue.Length);
            Bytes(newValue);
            Byte((byte)oldValue.Length);
            Bytes(oldValue);
        }

        private static void WriteBVarChar(Stream s, string value)
        {
            value ??= "";
            s.WriteByte((byte)value.Length);
            var b = Encoding.Unicode.GetBytes(value);
            s.Write(b, 0, b.Length);
        }

        public void LoginAck(string progName, byte major, byte minor, ushort build)
        {
            var name = Encoding.Unicode.GetBytes(progName);
            Byte(0xAD);
            UShort(1 + 4 + 1 + name.Length + 4);
            Byte(1);
            Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            Byte((byte)progName.Length);
            Bytes(name);
            Byte(major);
            Byte(minor);
            Byte((byte)(build >> 8));
            Byte((byte)build);
        }

        /// <summary>An ERROR (class 11 and up) or INFO token.</summary>
        public void Message(bool error, int number, byte state, byte severity, string text, string server, string procedure, int line)
        {
            text ??= "";
            if (text.Length > 4000)
            {
                text = text.Substring(0, 4000);
            }
            int length = 4 + 1 + 1 + 2 + text.Length * 2 + 1 + (server ?? "").Length * 2 + 1 + (procedure ?? "").Length * 2 + 4;
            Byte(error ? (byte)0xAA : (byte)0xAB);
            UShort(length);
            Int(number);
            Byte(state);
            Byte(severity);
            UsVarChar(text);
            BVarChar(server);
            BVarChar(procedure);
            Int(line);
        }

        public void DoneToken(byte token, ushort status, ushort command, long count)
        {
            Byte(token);
            UShort(status);
            UShort(command);
            Long(count);
        }

        public void ReturnStatus(int value)
        {
            Byte(0x79);
            Int(value);
        }

        public void ReturnValue(ushort ordinal, string name, SqlType type, object value)
        {
            Byte(0xAC);
            UShort(ordinal);
            BVarChar(name);
            Byte(0x01);
            Int(0);
            UShort(0x0001);
            TypeInfo(type);
            Value(type, value);
        }

        public void ColumnMetadata(IList<ResultColumn> columns)
        {
            Byte(0x81);
            UShort(columns.Count);
            foreach (var c in columns)
            {
                Int(0);
                // Every column is marked nullable (0x0001) with updatability unknown (0x0008),
                // whatever the real column allows; SQL Server clears the nullable bit for NOT NULL
                // columns.
                ushort flags = 0x0001 | 0x0008;
                if (c.Identity)
                {
                    flags |= 0x0010;
                }
                UShort(flags);
                TypeInfo(c.Type);
                BVarChar(c.Name ?? "");
            }
        }

        public void Row(IList<ResultColumn> columns, object[] row)
        {
            Byte(0xD1);
            for (int i = 0; i < columns.Count; i++)
            {
                Value(columns[i].Type, row[i]);
            }
        }

        // ---- types and values ----

        /// <summary>The wire type used for a result column or output parameter of the given T-SQL type.</summary>
        public void TypeInfo(SqlType t)
        {
            switch (t.Kind)
            {
                // Each integer kind goes out as the nullable INTN type with its byte length, and
                // bit, money, float and datetime likewise use their nullable variants.
                case SqlTypeKind.TinyInt: Byte(0x26); Byte(1); break;
                case SqlTypeKind.SmallInt: Byte(0x26); Byte(2); break;
                case SqlTypeKind.Int: Byte(0x26); Byte(4); break;
                case SqlTypeKind.BigInt: Byte(0x26); Byte(8); break;
                case SqlTypeKind.Bit: Byte(0x68); Byte(1); break;
                case SqlTypeKind.Decimal: Byte(0x6C); Byte(DecimalLength(t.Precision)); Byte(t.Precision); Byte(t.Scale); break;
                case SqlTypeKind.Money: Byte(0x6E); Byte(8); break;
                case SqlTypeKind.SmallMoney: Byte(0x6E); Byte(4); break;
                case SqlTypeKind.Float: Byte(0x6D); Byte(8); break;
                case SqlTypeKind.Real: Byte(0x6D); Byte(4); break;
                case SqlTypeKind.DateTime: Byte(0x6F); Byte(8); break;
                case SqlTypeKind.SmallDateTime: Byte(0x6F); Byte(4); break;
                case SqlTypeKind.Date: Byte(0x28); break;
                // Time, datetime2 and datetimeoffset always carry scale 7 here, whatever scale was
                // declared, whereas SQL Server sends the column's declared scale; Value writes 5
                // bytes of 100-nanosecond ticks to match.
                case SqlTypeKind.Time: Byte(0x29); Byte(7); break;
                case SqlTypeKind.DateTime2: Byte(0x2A); Byte(7); break;
                case SqlTypeKind.DateTimeOffset: Byte(0x2B); Byte(7); break;
                case SqlTypeKind.UniqueIdentifier: Byte(0x24); Byte(16); break;
                // Binary, image and timestamp all go out as varbinary (0xA5), becoming
                // varbinary(max) beyond 8000 bytes or for image, unlike SQL Server, which keeps
                // their own wire types.
                case SqlTypeKind.Binary:
                case SqlTypeKind.VarBinary:
                case SqlTypeKind.Image:
                case SqlTypeKind.Timestamp:
                    Byte(0xA5);
                    UShort(t.Length < 0 || t.Length > 8000 || t.Kind == SqlTypeKind.Image ? 0xFFFF : Math.Max(t.Length, 1));
                    break;
                // Every other kind, including char, varchar, text, xml and sql_variant, is sent as
                // nvarchar with the one fixed collation above, unlike SQL Server, which uses the
                // proper type and each column's collation.
                default:
                    Byte(0xE7);
                    UShort(IsMaxString(t) ? 0xFFFF : Math.Max(t.Length, 1) * 2);
                    Bytes(Collation);
                    break;
            }
        }

        private static bool IsMaxString(SqlType t)
        {
            return t.Length < 0 || t.Length > 4000 || t.Kind == SqlTypeKind.Text || t.Kind == SqlTypeKind.NText || t.Kind == SqlTypeKind.Xml || t.Kind == SqlTypeKind.SqlVariant;
        }

        /// <summary>
        /// Decimals always go with the longest length, 17 (sign and 16 bytes). SqlClient's bulk copy
        /// writes 16 bytes whatever length the target's metadata gives, so a shorter length would not
        /// match what it sends back.
        /// </summary>
        private static byte DecimalLength(byte precision)
        {
            return 17;
        }

        public void Value(SqlType t, object value)
        {
            bool isNull = value == null || value is DBNull;
            switch (t.Kind)
            {
                case SqlTypeKind.TinyInt:
                case SqlTypeKind.SmallInt:
                case SqlTypeKind.Int:
                case SqlTypeKind.BigInt:
                    {
                        int size = t.Kind == SqlTypeKind.TinyInt ? 1 : t.Kind == SqlTypeKind.SmallInt ? 2 : t.Kind == SqlTypeKind.Int ? 4 : 8;
                        if (isNull) { Byte(0); return; }
                        long v = Convert.ToInt64(value is bool bv ? (bv ? 1 : 0) : value);
                        Byte((byte)size);
                        for (int i = 0; i < size; i++)
                        {
                            Byte((byte)(v >> (8 * i)));
                        }
                        return;
                    }
                case SqlTypeKind.Bit:
                    if (isNull) { Byte(0); return; }
                    Byte(1);
                    Byte(value is bool b ? (byte)(b ? 1 : 0) : (byte)(Convert.ToDecimal(value) != 0 ? 1 : 0));
                    return;
                case SqlTypeKind.Decimal:
                    {
                        if (isNull) { Byte(0); return; }
                        byte len = DecimalLength(t.Precision);
                        BigInteger scaled = Scaled(Convert.ToDecimal(value), t.Scale);
                        Byte(len);
                        Byte(scaled.Sign < 0 ? (byte)0 : (byte)1);
                        var bytes = BigInteger.Abs(scaled).ToByteArray();
                        for (int i = 0; i < len - 1; i++)
                        {
                            Byte(i < bytes.Length ? bytes[i] : (byte)0);
                        }
                        return;
                    }
                case SqlTypeKind.Money:
                case SqlTypeKind.SmallMoney:
                    {
                        if (isNull) { Byte(0); return; }
                        long v = (long)decimal.Round(Convert.ToDecimal(value) * 10000m);
                        if (t.Kind == SqlTypeKind.SmallMoney)
                        {
                            Byte(4);
                            Int((int)v);
                        }
                        else
                        {
                            Byte(8);
                            Int((int)(v >> 32));
                            Int((int)v);
                        }
                        return;
                    }
                case SqlTypeKind.Float:
                    if (isNull) { Byte(0); return; }
                    Byte(8);
                    Bytes(BitConverter.GetBytes(Convert.ToDouble(value)));
                    return;
                case SqlTypeKind.Real:
                    if (isNull) { Byte(0); return; }
                    Byte(4);
                    Bytes(BitConverter.GetBytes(Convert.ToSingle(value)));
                    return;
                case SqlTypeKind.DateTime:
                case SqlTypeKind.SmallDateTime:
                    {
                        if (isNull) { Byte(0); return; }
                        DateTime d = ToDateTime(value);
                        if (t.Kind == SqlTypeKind.SmallDateTime)
                        {
                            var r = d.AddSeconds(30);
                            Byte(4);
                            UShort((int)(r.Date - new DateTime(1900, 1, 1)).TotalDays);
                            UShort(r.Hour * 60 + r.Minute);
                            return;
                        }
                        int days = (int)(d.Date - new DateTime(1900, 1, 1)).TotalDays;
                        long ticks300 = (long)Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                        if (ticks300 >= 25920000)
                        {
                            days++;
                            ticks300 = 0;
                        }
                        Byte(8);
                        Int(days);
                        Int((int)ticks300);
                        return;
                    }
                case SqlTypeKind.Date:
                    {
                        if (isNull) { Byte(0); return; }
                        int days = ToDateTime(value).Date.Subtract(DateTime.MinValue).Days;
                        Byte(3);
                        Byte((byte)days); Byte((byte)(days >> 8)); Byte((byte)(days >> 16));
                        return;
                    }
                case SqlTypeKind.Time:
                    {
                        if (isNull) { Byte(0); return; }
                        TimeSpan ts = value is TimeSpan span ? span : value is DateTime dt ? dt.TimeOfDay : TimeSpan.Parse(value.ToString());
                        Byte(5);
                        WriteTime(ts.Ticks);
                        return;
                    }
                case SqlTypeKind.DateTime2:
                    {
                        if (isNull) { Byte(0); return; }
                        DateTime d = ToDateTime(value);
                        Byte(8);
                        WriteTime(d.TimeOfDay.Ticks);
                        int days = d.Date.Subtract(DateTime.MinValue).Days;
                        Byte((byte)days); Byte((byte)(days >> 8)); Byte((byte)(days >> 16));
                        return;
                    }
                case SqlTypeKind.DateTimeOffset:
                    {
                        if (isNull) { Byte(0); return; }
                        DateTimeOffset o = value is DateTimeOffset dto ? dto : new DateTimeOffset(ToDateTime(value).ToUniversalTime(), TimeSpan.Zero);
                        DateTime utc = o.UtcDateTime;
                        Byte(10);
                        WriteTime(utc.TimeOfDay.Ticks);
                        int days = utc.Date.Subtract(DateTime.MinValue).Days;
                        Byte((byte)days); Byte((byte)(days >> 8)); Byte((byte)(days >> 16));
                        UShort((int)o.Offset.TotalMinutes);
                        return;
                    }
                case SqlTypeKind.UniqueIdentifier:
                    if (isNull) { Byte(0); return; }
                    Byte(16);
                    Bytes((value is Guid g ? g : Guid.Parse(value.ToString())).ToByteArray());
                    return;
                case SqlTypeKind.Binary:
                case SqlTypeKind.VarBinary:
                case SqlTypeKind.Image:
                case SqlTypeKind.Timestamp:
                    {
                        byte[] data = isNull ? null : value as byte[] ?? Encoding.Unicode.GetBytes(value.ToString());
                        if (t.Length < 0 || t.Length > 8000 || t.Kind == SqlTypeKind.Image)
                        {
                            Plp(data);
                        }
                        else if (data == null)
                        {
                            UShort(0xFFFF);
                        }
                        else
                        {
                            UShort(data.Length);
                            Bytes(data);
                        }
                        return;
                    }
                default:
                    {
                        byte[] data = isNull ? null : Encoding.Unicode.GetBytes(ToText(value));
                        if (IsMaxString(t))
                        {
                            Plp(data);
                        }
                        else if (data == null)
                        {
                            UShort(0xFFFF);
                        }
                        else
                        {
                            UShort(data.Length);
                            Bytes(data);
                        }
                        return;
                    }
            }
        }

        private void WriteTime(long ticks)
        {
            for (int i = 0; i < 5; i++)
            {
                Byte((byte)(ticks >> (8 * i)));
            }
        }

        private void Plp(byte[] data)
        {
            if (data == null)
            {
                Long(-1);
                return;
            }
            Long(data.Length);
            if (data.Length > 0)
            {
                Int(data.Length);
                Bytes(data);
            }
            Int(0);
        }

        public static BigInteger Scaled(decimal value, int scale)
        {
            int[] bits = decimal.GetBits(value);
            var magnitude = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
            int valueScale = (bits[3] >> 16) & 0xFF;
            if (scale >= valueScale)
            {
                magnitude *= BigInteger.Pow(10, scale - valueScale);
            }
            else
            {
                var divisor = BigInteger.Pow(10, valueScale - scale);
                var q = BigInteger.DivRem(magnitude, divisor, out var r);
                if (r * 2 >= divisor)
                {
                    q += 1;
                }
                magnitude = q;
            }
            return bits[3] < 0 ? -magnitude : magnitude;
        }

        public static DateTime ToDateTime(object value)
        {
            switch (value)
            {
                case DateTime d: return d;
                case DateTimeOffset o: return o.LocalDateTime;
                case DateOnly d: return d.ToDateTime(TimeOnly.MinValue);
                default: return Convert.ToDateTime(value, System.Globalization.CultureInfo.InvariantCulture);
            }
        }

        public static string ToText(object value)
        {
            switch (value)
            {
                case string s: return s;
                case bool b: return b ? "1" : "0";
                case DateTime d: return d.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture);
                case IFormattable f: return f.ToString(null, System.Globalization.CultureInfo.InvariantCulture);
                default: return value.ToString();
            }
        }
    }
}
