// Stands in for Microsoft SQL Server's network side: the TDS 7.4 messages that System.Data.SqlClient
// exchanges with it (packets, pre-login, login, request parsing, result tokens and their data types).
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Numerics;
using System.Text;

namespace SqlServer
{
    /// <summary>One client message: the payloads of its packets up to the end-of-message one.</summary>
    sealed class TdsMessage
    {
        public byte Type;
        public byte Status;
        public byte[] Data;
    }

    /// <summary>Splits and joins TDS packets on the connection's stream.</summary>
    sealed class TdsStream
    {
        public const byte Batch = 1, Rpc = 3, Reply = 4, Attention = 6, TransactionManager = 14, Login7 = 16, PreLogin = 18;
        readonly Stream stream;
        public int PacketSize = 4096;
        public int Spid;

        public TdsStream(Stream stream) { this.stream = stream; }

        /// <summary>The next message, or null when the client has closed the connection.</summary>
        public TdsMessage Read()
        {
            var data = new MemoryStream();
            TdsMessage msg = null;
            while (true)
            {
                byte[] header = ReadExact(8);
                if (header == null) return null;
                int length = (header[2] << 8) | header[3];
                byte[] body = ReadExact(length - 8);
                if (body == null) return null;
                if (msg == null) msg = new TdsMessage { Type = header[0], Status = header[1] };
                data.Write(body, 0, body.Length);
                if ((header[1] & 1) != 0) break;
            }
            msg.Data = data.ToArray();
            return msg;
        }

        byte[] ReadExact(int n)
        {
            var buf = new byte[n];
            for (int got = 0; got < n; )
            {
                int r = stream.Read(buf, got, n - got);
                if (r <= 0) return null;
                got += r;
            }
            return buf;
        }

        public void Write(byte type, byte[] data)
        {
            int chunk = PacketSize - 8, offset = 0;
            byte packetId = 1;
            do
            {
                int n = Math.Min(chunk, data.Length - offset);
                bool last = offset + n >= data.Length;
                var packet = new byte[n + 8];
                packet[0] = type;
                packet[1] = (byte)(last ? 1 : 0);
                packet[2] = (byte)((n + 8) >> 8);
                packet[3] = (byte)(n + 8);
                packet[4] = (byte)(Spid >> 8);
                packet[5] = (byte)Spid;
                packet[6] = packetId++;
                Array.Copy(data, offset, packet, 8, n);
                stream.Write(packet, 0, packet.Length);
                offset += n;
            } while (offset < data.Length);
            stream.Flush();
        }
    }

    /// <summary>Reads the little-endian fields of a client message.</summary>
    sealed class TdsReader
    {
        readonly byte[] data;
        public int Pos;
        public TdsReader(byte[] data, int pos = 0) { this.data = data; Pos = pos; }
        public bool AtEnd { get { return Pos >= data.Length; } }
        public byte Byte() { return data[Pos++]; }
        public ushort UShort() { Pos += 2; return BitConverter.ToUInt16(data, Pos - 2); }
        public int Int() { Pos += 4; return BitConverter.ToInt32(data, Pos - 4); }
        public long Long() { Pos += 8; return BitConverter.ToInt64(data, Pos - 8); }
        public byte[] Bytes(int n) { var b = new byte[n]; Array.Copy(data, Pos, b, 0, n); Pos += n; return b; }
        public string Unicode(int chars) { Pos += chars * 2; return Encoding.Unicode.GetString(data, Pos - chars * 2, chars * 2); }
        public string BVarChar() { return Unicode(Byte()); }
        public string UsVarChar() { return Unicode(UShort()); }

        /// <summary>Skips the ALL_HEADERS block that SqlClient puts before batches, RPCs and transaction requests.</summary>
        public void SkipAllHeaders() { Pos += BitConverter.ToInt32(data, Pos); }

        /// <summary>Reads one RPC parameter value described by its TYPE_INFO, as the .NET value SqlCore takes.</summary>
        public object Value()
        {
            byte type = Byte();
            switch (type)
            {
                case 0x1F: return DBNull.Value;
                case 0x30: return Byte();
                case 0x32: return Byte() != 0;
                case 0x34: return (short)UShort();
                case 0x38: return Int();
                case 0x7F: return Long();
                case 0x3B: return (double)BitConverter.ToSingle(Bytes(4), 0);
                case 0x3E: return BitConverter.ToDouble(Bytes(8), 0);
                case 0x3D: return FixedValue(0x6F, 8);
                case 0x3A: return FixedValue(0x6F, 4);
                case 0x3C: return FixedValue(0x6E, 8);
                case 0x7A: return FixedValue(0x6E, 4);
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F:
                    {
                        Byte();
                        int len = Byte();
                        return len == 0 ? DBNull.Value : FixedValue(type, len);
                    }
                case 0x6A: case 0x6C: case 0x37: case 0x3F:
                    {
                        Byte(); Byte();
                        byte scale = Byte();
                        int len = Byte();
                        if (len == 0) return DBNull.Value;
                        bool positive = Byte() == 1;
                        var mantissa = new BigInteger(Bytes(len - 1).Concat0());
                        return (positive ? 1 : -1) * (decimal)mantissa / (decimal)BigInteger.Pow(10, scale);
                    }
                case 0x28:
                    {
                        int len = Byte();
                        return len == 0 ? DBNull.Value : (object)Date(Bytes(3), 0);
                    }
                case 0x29: case 0x2A: case 0x2B:
                    {
                        byte scale = Byte();
                        int len = Byte();
                        if (len == 0) return DBNull.Value;
                        byte[] b = Bytes(len);
                        int timeLen = scale <= 2 ? 3 : scale <= 4 ? 4 : 5;
                        var t = new byte[8];
                        Array.Copy(b, 0, t, 0, timeLen);
                        long ticks = BitConverter.ToInt64(t, 0) * (long)Math.Pow(10, 7 - scale);
                        if (type == 0x29) return new DateTime(ticks);
                        DateTime d = Date(b, timeLen).AddTicks(ticks);
                        return type == 0x2B ? d.AddMinutes(BitConverter.ToInt16(b, timeLen + 3)) : d;
                    }
                case 0xA5: case 0xA7: case 0xAD: case 0xAF: case 0xE7: case 0xEF:
                    {
                        int max = UShort();
                        if (type == 0xA7 || type == 0xAF || type == 0xE7 || type == 0xEF) Bytes(5);
                        byte[] b;
                        if (max == 0xFFFF) b = Plp();
                        else { int len = UShort(); b = len == 0xFFFF ? null : Bytes(len); }
                        return Typed(type, b);
                    }
                case 0x22: case 0x23: case 0x63:
                    {
                        Int();
                        if (type != 0x22) Bytes(5);
                        int len = Int();
                        return Typed(type, len == -1 ? null : Bytes(len));
                    }
                default:
                    throw new NotSupportedException("parameter type 0x" + type.ToString("X2"));
            }
        }

        object FixedValue(byte type, int len)
        {
            byte[] b = Bytes(len);
            switch (type)
            {
                case 0x24: return new Guid(b);
                case 0x26: return len == 1 ? (object)b[0] : len == 2 ? (object)BitConverter.ToInt16(b, 0) : len == 4 ? (object)BitConverter.ToInt32(b, 0) : BitConverter.ToInt64(b, 0);
                case 0x68: return b[0] != 0;
                case 0x6D: return len == 4 ? (double)BitConverter.ToSingle(b, 0) : BitConverter.ToDouble(b, 0);
                case 0x6E: return len == 4 ? BitConverter.ToInt32(b, 0) / 10000m : (((long)BitConverter.ToInt32(b, 0) << 32) | BitConverter.ToUInt32(b, 4)) / 10000m;
                default:
                    if (len == 4) return new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2));
                    return TdsWriter.SqlBase.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Floor(BitConverter.ToUInt32(b, 4) / 0.3 + 0.5));
            }
        }

        static DateTime Date(byte[] b, int at)
        {
            return new DateTime(1, 1, 1).AddDays(b[at] | (b[at + 1] << 8) | (b[at + 2] << 16));
        }

        static object Typed(byte type, byte[] b)
        {
            if (b == null) return DBNull.Value;
            if (type == 0xE7 || type == 0xEF || type == 0x63) return Encoding.Unicode.GetString(b);
            if (type == 0xA7 || type == 0xAF || type == 0x23) return TdsWriter.Ansi.GetString(b);
            return b;
        }

        byte[] Plp()
        {
            if (Long() == -1) return null;
            var ms = new MemoryStream();
            for (int len = Int(); len != 0; len = Int()) ms.Write(Bytes(len), 0, len);
            return ms.ToArray();
        }
    }

    static class BytesExtension
    {
        /// <summary>Appends a zero byte so that BigInteger reads the magnitude as unsigned.</summary>
        public static byte[] Concat0(this byte[] b)
        {
            var r = new byte[b.Length + 1];
            b.CopyTo(r, 0);
            return r;
        }
    }

    /// <summary>Writes the tokens of a reply (tabular result) message.</summary>
    sealed class TdsWriter
    {
        public static readonly DateTime SqlBase = new DateTime(1900, 1, 1);
        public static readonly Encoding Ansi = GetAnsi();
        /// <summary>SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case- and accent-insensitive flags, sort id 52.</summary>
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        public const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttention = 0x20;
        public const byte DoneToken = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF;

        readonly MemoryStream ms = new MemoryStream();
        readonly BinaryWriter w;

        public TdsWriter() { w = new BinaryWriter(ms, Encoding.Unicode); }

        static Encoding GetAnsi()
        {
            try { return Encoding.GetEncoding(1252); }
            catch (Exception) { return Encoding.GetEncoding("iso-8859-1"); }
        }

        public byte[] ToArray() { return ms.ToArray(); }
        public void Raw(byte[] b) { w.Write(b); }

        void BVarChar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }
        void UsVarChar(string s) { w.Write((ushort)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

        /// <summary>Database (1), language (2) and packet size (4) changes carry names; others raw bytes.</summary>
        public void EnvChange(byte type, string newValue, string oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((ushort)(3 + 2 * (newValue.Length + oldValue.Length)));
            w.Write(type);
            BVarChar(newValue);
            BVarChar(oldValue);
        }

        public void EnvChange(byte type, byte[] newValue, byte[] oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((ushort)(3 + newValue.Length + oldValue.Length));
            w.Write(type);
            w.Write((byte)newValue.Length);
            w.Write(newValue);
            w.Write((byte)oldValue.Length);
            w.Write(oldValue);
        }

        public void LoginAck()
        {
            const string prog = "Microsoft SQL Server";
            w.Write((byte)0xAD);
            w.Write((ushort)(1 + 4 + 1 + prog.Length * 2 + 4));
            w.Write((byte)1);
            w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            BVarChar(prog);
            w.Write(new byte[] { 11, 0, 0x0C, 0x38 });
        }

        /// <summary>An ERROR (0xAA, class 11 and above) or INFO (0xAB) message.</summary>
        public void Message(bool error, int number, byte cls, string text)
        {
            const string server = "SqlServer";
            w.Write((byte)(error ? 0xAA : 0xAB));
            w.Write((ushort)(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4));
            w.Write(number);
            w.Write((byte)1);
            w.Write(cls);
            UsVarChar(text);
            BVarChar(server);
            BVarChar("");
            w.Write(1);
        }

        public void Done(byte token, ushort status, ushort curCmd, long count)
        {
            w.Write(token);
            w.Write(status);
            w.Write(curCmd);
            w.Write(count);
        }

        public void ReturnStatus(int value) { w.Write((byte)0x79); w.Write(value); }

        /// <summary>COLMETADATA and one ROW per data row, each column typed from its .NET type.</summary>
        public void Table(DataTable table)
        {
            int n = table.Columns.Count;
            var types = new byte[n];
            var scales = new byte[n];
            var plp = new bool[n];
            w.Write((byte)0x81);
            w.Write((ushort)n);
            for (int i = 0; i < n; i++)
            {
                Type t = table.Columns[i].DataType;
                if (t == typeof(object))
                    t = table.Rows.Cast<DataRow>().Select(row => row[i]).Where(v => v != DBNull.Value).Select(v => v.GetType()).FirstOrDefault() ?? typeof(string);
                // Every column goes out with user type 0 and flags 1 (nullable), and its type is
                // taken from the .NET values rather than a declared SQL type as SQL Server sends:
                // integers as INTN, all dates as DATETIME, floats as FLTN(8), decimals as
                // NUMERIC(38), strings as NVARCHAR(4000) or NVARCHAR(MAX), and byte arrays as
                // VARBINARY(8000) or VARBINARY(MAX).
                w.Write(0);
                w.Write((ushort)1);
                if (t == typeof(byte) || t == typeof(short) || t == typeof(int) || t == typeof(long))
                {
                    types[i] = 0x26;
                    w.Write(types[i]);
                    scales[i] = (byte)(t == typeof(byte) ? 1 : t == typeof(short) ? 2 : t == typeof(int) ? 4 : 8);
                    w.Write(scales[i]);
                }
                else if (t == typeof(bool)) { types[i] = 0x68; w.Write(types[i]); w.Write((byte)1); }
                else if (t == typeof(double) || t == typeof(float)) { types[i] = 0x6D; w.Write(types[i]); w.Write((byte)8); }
                else if (t == typeof(DateTime)) { types[i] = 0x6F; w.Write(types[i]); w.Write((byte)8); }
                else if (t == typeof(Guid)) { types[i] = 0x24; w.Write(types[i]); w.Write((byte)16); }
                else if (t == typeof(decimal))
                {
                    // The largest scale of the values, lowered while a value would not fit in a .NET decimal.
                    var values = table.Rows.Cast<DataRow>().Where(row => row[i] != DBNull.Value).Select(row => Convert.ToDecimal(row[i])).ToList();
                    foreach (decimal d in values) scales[i] = Math.Max(scales[i], (byte)((decimal.GetBits(d)[3] >> 16) & 0xFF));
                    while (scales[i] > 0 && values.Any(d => BigInteger.Abs(Mantissa(d, scales[i])) >= BigInteger.Pow(2, 96))) scales[i]--;
                    types[i] = 0x6C;
                    w.Write(types[i]);
                    w.Write((byte)17);
                    w.Write((byte)38);
                    w.Write(scales[i]);
                }
                else
                {
                    bool binary = t == typeof(byte[]);
                    types[i] = (byte)(binary ? 0xA5 : 0xE7);
                    foreach (DataRow row in table.Rows)
                        if (row[i] != DBNull.Value && (binary ? ((byte[])row[i]).Length : 2 * Convert.ToString(row[i]).Length) > 8000) plp[i] = true;
                    w.Write(types[i]);
                    w.Write((ushort)(plp[i] ? 0xFFFF : 8000));
                    if (!binary) w.Write(Collation);
                }
                string name = table.Columns[i].ColumnName;
                BVarChar(name.Length > 128 ? name.Substring(0, 128) : name);
            }
            foreach (DataRow row in table.Rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < n; i++) Value(types[i], scales[i], plp[i], row[i]);
            }
        }

        /// <summary>The value times 10^scale, rounded, as SQL Server's decimal digits hold it.</summary>
        static BigInteger Mantissa(decimal d, int scale)
        {
            int[] bits = decimal.GetBits(decimal.Round(d, Math.Min(scale, 28)));
            var m = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
            m *= BigInteger.Pow(10, scale - ((bits[3] >> 16) & 0xFF));
            return bits[3] < 0 ? -m : m;
        }

        /// <summary>One column value of a ROW; scale is the decimal scale, or the width of an integer column.</summary>
        void Value(byte type, byte scale, bool plp, object v)
        {
            bool isNull = v == null || v == DBNull.Value;
            if (type == 0xE7 || type == 0xA5)
            {
                byte[] b = isNull ? null : type == 0xA5 ? (byte[])v : Encoding.Unicode.GetBytes(Convert.ToString(v));
                if (plp)
                {
                    if (b == null) { w.Write(-1L); return; }
                    w.Write((long)b.Length);
                    if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                    w.Write(0);
                    return;
                }
                w.Write((ushort)(b == null ? 0xFFFF : b.Length));
                if (b != null) w.Write(b);
                return;
            }
            if (isNull) { w.Write((byte)0); return; }
            switch (type)
            {
                case 0x26:
                    w.Write(scale);
                    if (scale == 1) w.Write(Convert.ToByte(v));
                    else if (scale == 2) w.Write(Convert.ToInt16(v));
                    else if (scale == 4) w.Write(Convert.ToInt32(v));
                    else w.Write(Convert.ToInt64(v));
                    break;
                case 0x68: w.Write((byte)1); w.Write((byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
                case 0x6D: w.Write((byte)8); w.Write(Convert.ToDouble(v)); break;
                case 0x24: w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); break;
                case 0x6F:
                    {
                        DateTime d = (DateTime)v;
                        int days = (d.Date - SqlBase).Days;
                        long time = (long)(d.TimeOfDay.TotalMilliseconds * 0.3 + 0.5);
                        if (time >= 300L * 86400) { days++; time = 0; }
                        w.Write((byte)8);
                        w.Write(days);
                        w.Write((uint)time);
                        break;
                    }
                default:
                    {
                        BigInteger m = Mantissa(Convert.ToDecimal(v), scale);
                        var mag = new byte[16];
                        byte[] raw = BigInteger.Abs(m).ToByteArray();
                        Array.Copy(raw, mag, Math.Min(raw.Length, 16));
                        w.Write((byte)17);
                        w.Write((byte)(m.Sign < 0 ? 0 : 1));
                        w.Write(mag);
                        break;
                    }
            }
        }
    }
}
