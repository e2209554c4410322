// Stand-in for SQL Server (not the real product): TDS column types and values.
// Result columns are typed from the PostgreSQL values; RPC parameter values are read into .NET values.
using System.Numerics;
using System.Text;

namespace SqlServerStandIn;

enum Kind { Int, BigInt, SmallInt, Bit, Decimal, Float, DateTime, NVarChar, NVarCharMax, VarBinary, VarBinaryMax, Guid }

class Column
{
    public string Name;
    public Kind Kind;
    public int Scale;

    /// <summary>Types a result column from its .NET type and the values it holds.</summary>
    public static Column From(string name, Type t, IEnumerable<object> values, int? scale)
    {
        var c = new Column { Name = name };
        // Columns are typed from the .NET type and the values held, so a bigint column whose
        // values fit in int goes out as int and text over 4000 characters as nvarchar(max); SQL
        // Server sends each column's declared type whatever it holds.
        if (t == typeof(int)) c.Kind = Kind.Int;
        else if (t == typeof(long)) c.Kind = values.All(v => v == null || (long)v is >= int.MinValue and <= int.MaxValue) ? Kind.Int : Kind.BigInt; // COUNT(*) is int
        else if (t == typeof(short) || t == typeof(byte)) c.Kind = Kind.SmallInt;
        else if (t == typeof(bool)) c.Kind = Kind.Bit;
        else if (t == typeof(double) || t == typeof(float)) c.Kind = Kind.Float;
        else if (t == typeof(DateTime) || t == typeof(DateTimeOffset) || t == typeof(DateOnly)) c.Kind = Kind.DateTime;
        else if (t == typeof(Guid)) c.Kind = Kind.Guid;
        else if (t == typeof(byte[])) c.Kind = values.Any(v => v is byte[] b && b.Length > 8000) ? Kind.VarBinaryMax : Kind.VarBinary;
        else if (t == typeof(decimal))
        {
            c.Kind = Kind.Decimal;
            c.Scale = scale is int s && s >= 0 ? s : values.OfType<decimal>().Select(d => (int)d.Scale).DefaultIfEmpty(0).Max();
            // Precision is always sent as 38 and scale is capped at 20, where SQL Server sends the
            // column's declared precision and scale.
            c.Scale = Math.Min(c.Scale, 20);
        }
        else c.Kind = values.Any(v => v != null && Text(v).Length > 4000) ? Kind.NVarCharMax : Kind.NVarChar;
        return c;
    }

    static string Text(object v) => v is string s ? s : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);

    public void WriteTypeInfo(TokenWriter w)
    {
        switch (Kind)
        {
            case Kind.Int: w.Byte(0x26); w.Byte(4); break;
            case Kind.BigInt: w.Byte(0x26); w.Byte(8); break;
            case Kind.SmallInt: w.Byte(0x26); w.Byte(2); break;
            case Kind.Bit: w.Byte(0x68); w.Byte(1); break;
            case Kind.Float: w.Byte(0x6D); w.Byte(8); break;
            case Kind.DateTime: w.Byte(0x6F); w.Byte(8); break;
            case Kind.Guid: w.Byte(0x24); w.Byte(16); break;
            case Kind.Decimal: w.Byte(0x6A); w.Byte(17); w.Byte(38); w.Byte(Scale); break;
            case Kind.NVarChar: w.Byte(0xE7); w.U16(8000); w.Bytes(Tds.Collation); break;
            case Kind.NVarCharMax: w.Byte(0xE7); w.U16(0xFFFF); w.Bytes(Tds.Collation); break;
            case Kind.VarBinary: w.Byte(0xA5); w.U16(8000); break;
            case Kind.VarBinaryMax: w.Byte(0xA5); w.U16(0xFFFF); break;
        }
    }

    public void WriteValue(TokenWriter w, object v)
    {
        bool isNull = v == null || v is DBNull;
        switch (Kind)
        {
            case Kind.Int: case Kind.BigInt: case Kind.SmallInt:
                if (isNull) { w.Byte(0); break; }
                long l = Convert.ToInt64(v);
                if (Kind == Kind.Int) { w.Byte(4); w.I32((int)l); }
                else if (Kind == Kind.BigInt) { w.Byte(8); w.I64(l); }
                else { w.Byte(2); w.U16((short)l); }
                break;
            case Kind.Bit: if (isNull) w.Byte(0); else { w.Byte(1); w.Byte(Convert.ToBoolean(v) ? 1 : 0); } break;
            case Kind.Float:
                if (isNull) w.Byte(0); else { w.Byte(8); w.I64(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v))); }
                break;
            case Kind.Guid: if (isNull) w.Byte(0); else { w.Byte(16); w.Bytes(((Guid)v).ToByteArray()); } break;
            case Kind.DateTime:
                if (isNull) { w.Byte(0); break; }
                // The offset of a DateTimeOffset is dropped and every date kind goes out as legacy
                // datetime, where SQL Server sends date, datetime2 and datetimeoffset columns as
                // those types.
                var dt = v is DateTimeOffset o ? o.DateTime : v is DateOnly d0 ? d0.ToDateTime(TimeOnly.MinValue) : (DateTime)v;
                int days = (int)(dt.Date - new DateTime(1900, 1, 1)).TotalDays;
                // Times past the last 1/300-second tick of a day (0.3 × 86,400,000 ms) are clamped
                // to it, where SQL Server's datetime rounding can carry into the next day.
                uint ticks = (uint)Math.Min(25919999, Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3));
                w.Byte(8); w.I32(days); w.I32((int)ticks);
                break;
            case Kind.Decimal:
                if (isNull) { w.Byte(0); break; }
                var m = Convert.ToDecimal(v);
                var r = Math.Round(Math.Abs(m), Scale);
                var bits = decimal.GetBits(r);
                var big = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
                big *= BigInteger.Pow(10, Scale - ((bits[3] >> 16) & 0xFF));
                var bytes = new byte[16]; big.ToByteArray(true).CopyTo(bytes, 0);
                w.Byte(17); w.Byte(m < 0 ? 0 : 1); w.Bytes(bytes);
                break;
            case Kind.NVarChar: case Kind.VarBinary:
                if (isNull) { w.U16(0xFFFF); break; }
                var b = Kind == Kind.VarBinary ? (byte[])v : Encoding.Unicode.GetBytes(Text(v));
                w.U16(b.Length); w.Bytes(b);
                break;
            default: // PLP (max types)
                if (isNull) { w.I64(-1); break; }
                var p = Kind == Kind.VarBinaryMax ? (byte[])v : Encoding.Unicode.GetBytes(Text(v));
                w.I64(p.Length);
                if (p.Length > 0) { w.I32(p.Length); w.Bytes(p); }
                w.I32(0);
                break;
        }
    }
}

/// <summary>Reads RPC parameters (name, status, TYPE_INFO, value).</summary>
class ParamReader
{
    readonly byte[] _b; public int Pos;
    public ParamReader(byte[] b, int pos) { _b = b; Pos = pos; }
    public bool More => Pos < _b.Length;
    public byte Byte() => _b[Pos++];
    public int U16() { int v = BitConverter.ToUInt16(_b, Pos); Pos += 2; return v; }
    public int I32() { int v = BitConverter.ToInt32(_b, Pos); Pos += 4; return v; }
    public byte[] Take(int n) { var r = _b.AsSpan(Pos, n).ToArray(); Pos += n; return r; }
    public string Chars(int n) { var s = Encoding.Unicode.GetString(_b, Pos, n * 2); Pos += n * 2; return s; }

    byte[] Plp()
    {
        long total = BitConverter.ToInt64(_b, Pos); Pos += 8;
        if (total == -1) return null;
        var ms = new MemoryStream();
        for (int n; (n = I32()) != 0;) ms.Write(Take(n));
        return ms.ToArray();
    }

    public (string name, bool output, object value) Param()
    {
        string name = Chars(Byte());
        bool output = (Byte() & 1) != 0;
        byte type = Byte();
        object val;
        switch (type)
        {
            case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: // INTN BITN FLTN MONEYN DATETIMN GUID
            {
                Byte(); int n = Byte();
                if (n == 0) { val = null; break; }
                var d = Take(n);
                val = type switch
                {
                    0x26 => n == 1 ? d[0] : n == 2 ? BitConverter.ToInt16(d) : n == 4 ? BitConverter.ToInt32(d) : (object)BitConverter.ToInt64(d),
                    0x68 => d[0] != 0,
                    0x6D => n == 4 ? BitConverter.ToSingle(d) : BitConverter.ToDouble(d),
                    0x6E => (n == 4 ? BitConverter.ToInt32(d) : ((long)BitConverter.ToInt32(d) << 32) | BitConverter.ToUInt32(d, 4)) / 10000m,
                    0x24 => new Guid(d),
                    _ => n == 4 ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d)).AddMinutes(BitConverter.ToUInt16(d, 2))
                                : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, 4) / 0.3)),
                };
                break;
            }
            case 0x30: val = Byte(); break;
            case 0x32: val = Byte() != 0; break;
            case 0x34: val = (short)U16(); break;
            case 0x38: val = I32(); break;
            case 0x7F: val = BitConverter.ToInt64(Take(8)); break;
            case 0x6A: case 0x6C: // DECIMALN NUMERICN
            {
                Byte(); Byte(); int scale = Byte(); int n = Byte();
                if (n == 0) { val = null; break; }
                bool pos = Byte() == 1;
                var mag = new BigInteger(Take(n - 1), true);
                var dv = (decimal)mag / (decimal)Math.Pow(10, scale);
                val = pos ? dv : -dv;
                break;
            }
            case 0x28: { int n = Byte(); val = n == 0 ? null : new DateTime(1, 1, 1).AddDays(Day3(Take(3))); break; }
            case 0x2A: // DATETIME2N
            {
                int scale = Byte(); int n = Byte();
                if (n == 0) { val = null; break; }
                var d = Take(n); long t = 0;
                for (int i = n - 4; i >= 0; i--) t = (t << 8) | d[i];
                val = new DateTime(1, 1, 1).AddDays(Day3(d[(n - 3)..])).AddTicks(t * (long)Math.Pow(10, 7 - scale));
                break;
            }
            case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
            {
                int max = U16();
                bool text = type != 0xA5 && type != 0xAD;
                // The five collation bytes are skipped and varchar is read as Latin-1, where SQL
                // Server decodes it by the collation's code page.
                if (text) Take(5);
                byte[] d;
                if (max == 0xFFFF) d = Plp();
                else { int n = U16(); d = n == 0xFFFF ? null : Take(n); }
                val = d == null ? null : !text ? d : type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(d) : (object)Encoding.Latin1.GetString(d);
                break;
            }
            default: throw new NotSupportedException($"parameter type 0x{type:X2} is not supported by the stand-in");
        }
        return (name, output, val);
    }

    static int Day3(byte[] d) => d[0] | (d[1] << 8) | (d[2] << 16);
}
