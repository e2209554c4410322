// Stand-in for SQL Server (not the real product): the TDS 7.4 wire format, only the parts that
// System.Data.SqlClient (Mono) uses: packets, PRELOGIN/LOGIN7 answers, COLMETADATA/ROW/DONE/ERROR tokens.
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

/// <summary>
/// The header's status byte is read only for end of message, so a reset-connection flag changes
/// nothing here, while SQL Server resets the session on it.
/// </summary>
static class Tds
{
    public const byte SqlBatch = 1, Rpc = 3, Reply = 4, Attention = 6, TransMgr = 14, Login7 = 16, PreLogin = 18;
    public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General, case-insensitive

    public static (byte type, byte[] data)? ReadMessage(NetworkStream s)
    {
        var ms = new MemoryStream();
        var hdr = new byte[8];
        byte type = 0;
        while (true)
        {
            if (!ReadExact(s, hdr, 8)) return null;
            type = hdr[0];
            int len = BinaryPrimitives.ReadUInt16BigEndian(hdr.AsSpan(2)) - 8;
            var body = new byte[len];
            if (!ReadExact(s, body, len)) return null;
            ms.Write(body);
            if ((hdr[1] & 1) != 0) break;
        }
        return (type, ms.ToArray());
    }

    static bool ReadExact(NetworkStream s, byte[] b, int n)
    {
        int off = 0;
        while (off < n) { int r = s.Read(b, off, n - off); if (r <= 0) return false; off += r; }
        return true;
    }

    public static void WriteMessage(NetworkStream s, byte type, byte[] data, int packetSize)
    {
        int max = packetSize - 8, off = 0; byte id = 1;
        do
        {
            int n = Math.Min(max, data.Length - off);
            var p = new byte[n + 8];
            p[0] = type; p[1] = (byte)(off + n >= data.Length ? 1 : 0);
            BinaryPrimitives.WriteUInt16BigEndian(p.AsSpan(2), (ushort)(n + 8));
            // The SPID bytes of the header stay zero, where SQL Server puts the session's process
            // id.
            p[6] = id++;
            Buffer.BlockCopy(data, off, p, 8, n);
            s.Write(p);
            off += n;
        } while (off < data.Length);
    }

    public static byte[] PreLoginReply()
    {
        // options: VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS; then terminator
        byte[][] vals = { new byte[] { 16, 0, 0x10, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[4], new byte[] { 0 } };
        var ms = new MemoryStream();
        int off = vals.Length * 5 + 1;
        for (int i = 0; i < vals.Length; i++)
        {
            ms.WriteByte((byte)i); ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off);
            ms.WriteByte(0); ms.WriteByte((byte)vals[i].Length); off += vals[i].Length;
        }
        ms.WriteByte(0xFF);
        foreach (var v in vals) ms.Write(v);
        return ms.ToArray();
    }
}

/// <summary>Builds a token stream of a reply.</summary>
class TokenWriter
{
    readonly MemoryStream _ms = new();
    public byte[] ToArray() => _ms.ToArray();
    public void Byte(int b) => _ms.WriteByte((byte)b);
    public void U16(int v) { Span<byte> b = stackalloc byte[2]; BinaryPrimitives.WriteUInt16LittleEndian(b, (ushort)v); _ms.Write(b); }
    public void I32(int v) { Span<byte> b = stackalloc byte[4]; BinaryPrimitives.WriteInt32LittleEndian(b, v); _ms.Write(b); }
    public void I64(long v) { Span<byte> b = stackalloc byte[8]; BinaryPrimitives.WriteInt64LittleEndian(b, v); _ms.Write(b); }
    public void Bytes(byte[] b) => _ms.Write(b);
    public void BVarChar(string s) { Byte(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
    public void USVarChar(string s) { U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

    public void EnvChange(int type, byte[] newValue, byte[] oldValue)
    {
        Byte(0xE3); U16(3 + newValue.Length + oldValue.Length); Byte(type);
        Byte(newValue.Length); Bytes(newValue); Byte(oldValue.Length); Bytes(oldValue);
    }
    public void EnvChange(int type, string newValue, string oldValue) =>
        EnvChange(type, Encoding.Unicode.GetBytes(newValue), newValue.Length, Encoding.Unicode.GetBytes(oldValue), oldValue.Length);
    void EnvChange(int type, byte[] nv, int nChars, byte[] ov, int oChars)
    {
        Byte(0xE3); U16(3 + nv.Length + ov.Length); Byte(type);
        Byte(nChars); Bytes(nv); Byte(oChars); Bytes(ov);
    }

    public void LoginAck()
    {
        var name = Encoding.Unicode.GetBytes("Microsoft SQL Server");
        Byte(0xAD); U16(1 + 4 + 1 + name.Length + 4);
        Byte(1); Bytes(new byte[] { 0x74, 0, 0, 4 }); Byte(name.Length / 2); Bytes(name);
        Bytes(new byte[] { 16, 0, 0x10, 0 });
    }

    /// <summary>curCmd: 0xC1 after a SELECT, 0xC5 after other statements (SqlClient counts rows affected only for these).</summary>
    public void Done(int token, int status, long rows, int curCmd = 0xC1) { Byte(token); U16(status); U16(curCmd); I64(rows); }

    public void Error(int number, string msg, int cls = 16)
    {
        var m = Encoding.Unicode.GetBytes(msg); var srv = Encoding.Unicode.GetBytes("SqlServerStandIn");
        Byte(0xAA); U16(4 + 1 + 1 + 2 + m.Length + 1 + srv.Length + 1 + 4);
        // State is fixed at 1, the procedure name is empty and the line is 1, where SQL Server
        // reports the procedure and line of the error.
        I32(number); Byte(1); Byte(cls); U16(msg.Length); Bytes(m); Byte(srv.Length / 2); Bytes(srv); Byte(0); I32(1);
    }

    public void ReturnStatus(int v) { Byte(0x79); I32(v); }
}
