// Stand-in for SQL Server: the TDS side (pre-login without encryption, LOGIN7, SQL batches,
// RPC, transaction requests, attention) and the token encoding of results, as Mono's
// System.Data.SqlClient speaks it (TDS 7.4). The statements themselves run in Engine.cs.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>A column or parameter type as TDS describes it.</summary>
    class TdsType
    {
        public byte Code;      // 0x26 INTN, 0x68 BITN, 0x6D FLTN, 0x6E MONEYN, 0x6A DECIMALN, 0x6F DATETIMN, 0xE7 NVARCHAR, 0xA5 VARBINARY, 0x24 GUID
        public int Len;        // byte length of fixed types, max byte length of variable types (0xFFFF = max)
        public byte Prec = 38, Scale;

        public static TdsType Int(int len) { return new TdsType { Code = 0x26, Len = len }; }
        public static readonly TdsType Bit = new TdsType { Code = 0x68, Len = 1 };
        public static TdsType Float(int len) { return new TdsType { Code = 0x6D, Len = len }; }
        public static readonly TdsType Money = new TdsType { Code = 0x6E, Len = 8 };
        public static TdsType Decimal(int p, int s) { return new TdsType { Code = 0x6A, Len = 17, Prec = (byte)p, Scale = (byte)s }; }
        public static readonly TdsType DateTime = new TdsType { Code = 0x6F, Len = 8 };
        public static TdsType NVarChar(int bytes) { return new TdsType { Code = 0xE7, Len = bytes > 8000 ? 0xFFFF : Math.Max(bytes, 2) }; }
        public static TdsType VarBinary(int bytes) { return new TdsType { Code = 0xA5, Len = bytes > 8000 ? 0xFFFF : Math.Max(bytes, 1) }; }
        public static readonly TdsType Guid = new TdsType { Code = 0x24, Len = 16 };

        public bool IsString { get { return Code == 0xE7; } }

        /// <summary>Converts a stored or computed value to the CLR value of this type (DBNull for null).</summary>
        public object Coerce(object v)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            try
            {
                switch (Code)
                {
                    case 0x26:
                        if (v is string) v = decimal.Parse((string)v, System.Globalization.CultureInfo.InvariantCulture);
                        if (v is bool) v = (bool)v ? 1 : 0;
                        long l = Convert.ToInt64(v);
                        // Narrowing casts here wrap without a check, so 300 stored as a one-byte
                        // int comes out as 44, where SQL Server raises an arithmetic overflow
                        // error.
                        return Len == 8 ? (object)l : Len == 4 ? (object)(int)l : Len == 2 ? (object)(short)l : (object)(byte)l;
                    case 0x68:
                        // Any string other than "1" or "true" gives false here, so "2" becomes 0,
                        // whereas SQL Server converts a nonzero numeric string to 1.
                        if (v is string) { string s = ((string)v).Trim(); return s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase); }
                        return Convert.ToInt64(v) != 0;
                    case 0x6D: return Len == 4 ? (object)Convert.ToSingle(v, System.Globalization.CultureInfo.InvariantCulture) : Convert.ToDouble(v, System.Globalization.CultureInfo.InvariantCulture);
                    case 0x6E: return Math.Round(Convert.ToDecimal(v, System.Globalization.CultureInfo.InvariantCulture), 4);
                    // Only the scale is applied; a value with more digits than Prec passes
                    // unchecked, where SQL Server raises an arithmetic overflow error.
                    case 0x6A: return Math.Round(Convert.ToDecimal(v, System.Globalization.CultureInfo.InvariantCulture), Scale);
                    case 0x6F:
                        if (v is System.DateTime) return v;
                        return System.DateTime.Parse(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.CultureInfo.InvariantCulture);
                    case 0x24: return v is System.Guid ? v : v is byte[] ? new System.Guid((byte[])v) : new System.Guid(v.ToString());
                    case 0xA5: return v is byte[] ? v : Encoding.UTF8.GetBytes(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                    default: return Session.ToText(v);
                }
            }
            catch (Exception)
            {
                // A value that fails to convert becomes NULL here, where SQL Server fails the
                // statement with a conversion error.
                return DBNull.Value;
            }
        }

        public void WriteInfo(TdsWriter w)
        {
            w.Byte(Code);
            switch (Code)
            {
                case 0xE7: w.UShort(Len); w.Bytes(TdsSession.Collation); break;
                case 0xA5: w.UShort(Len); break;
                case 0x6A: w.Byte(17); w.Byte(Prec); w.Byte(Scale); break;
                default: w.Byte((byte)Len); break;
            }
        }

        public void WriteValue(TdsWriter w, object v)
        {
            bool isNull = v == null || v is DBNull;
            if (Code == 0xE7 || Code == 0xA5)
            {
                byte[] data = isNull ? null : Code == 0xE7 ? Encoding.Unicode.GetBytes((string)v) : (byte[])v;
                if (Len == 0xFFFF)
                {
                    if (data == null) { w.Long(-1); return; }
                    w.Long(data.Length);
                    if (data.Length > 0) { w.Int(data.Length); w.Bytes(data); }
                    w.Int(0);
                }
                else if (data == null) w.UShort(0xFFFF);
                else { w.UShort(data.Length); w.Bytes(data); }
                return;
            }
            if (isNull) { w.Byte(0); return; }
            switch (Code)
            {
                case 0x26:
                    w.Byte((byte)Len);
                    long l = Convert.ToInt64(v);
                    for (int i = 0; i < Len; i++) w.Byte((byte)(l >> (8 * i)));
                    break;
                case 0x68: w.Byte(1); w.Byte((bool)v ? (byte)1 : (byte)0); break;
                case 0x6D:
                    w.Byte((byte)Len);
                    w.Bytes(Len == 4 ? BitConverter.GetBytes(Convert.ToSingle(v)) : BitConverter.GetBytes(Convert.ToDouble(v)));
                    break;
                case 0x6E:
                    long m = (long)Math.Round((decimal)v * 10000m);
                    w.Byte(8); w.Int((int)(m >> 32)); w.Int((int)m);
                    break;
                case 0x6A:
                    decimal d = (decimal)v;
                    decimal scaled = Math.Abs(Math.Round(d, Scale));
                    for (int i = 0; i < Scale; i++) scaled *= 10;
                    int[] bits = decimal.GetBits(decimal.Truncate(scaled));
                    w.Byte(17); w.Byte(d < 0 ? (byte)0 : (byte)1);
                    w.Int(bits[0]); w.Int(bits[1]); w.Int(bits[2]); w.Int(0);
                    break;
                case 0x6F:
                    System.DateTime dt = (System.DateTime)v;
                    System.DateTime day0 = new System.DateTime(1900, 1, 1);
                    w.Byte(8);
                    w.Int((int)(dt.Date - day0).TotalDays);
                    w.Int((int)Math.Round((dt - dt.Date).Ticks * 300.0 / TimeSpan.TicksPerSecond));
                    break;
                case 0x24: w.Byte(16); w.Bytes(((System.Guid)v).ToByteArray()); break;
            }
        }

        /// <summary>Reads a TYPE_INFO as the client sends it for an RPC parameter.</summary>
        public static TdsType ReadInfo(BinaryReader r, out byte wire)
        {
            wire = r.ReadByte();
            switch (wire)
            {
                case 0x30: return Int(1);
                case 0x34: return Int(2);
                case 0x38: return Int(4);
                case 0x7F: return Int(8);
                case 0x32: return Bit;
                case 0x3B: return Float(4);
                case 0x3E: return Float(8);
                case 0x3C: return Money;
                case 0x7A: return Money;
                case 0x3D: case 0x3A: return DateTime;
                case 0x26: return Int(r.ReadByte());
                case 0x68: r.ReadByte(); return Bit;
                case 0x6D: return Float(r.ReadByte());
                case 0x6E: r.ReadByte(); return Money;
                case 0x6F: r.ReadByte(); return DateTime;
                case 0x24: r.ReadByte(); return Guid;
                case 0x6A: case 0x6C: r.ReadByte(); { byte p = r.ReadByte(); byte s = r.ReadByte(); return Decimal(p, s); }
                case 0x28: return DateTime;
                case 0x29: case 0x2A: case 0x2B: r.ReadByte(); return DateTime;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: { int len = r.ReadUInt16(); r.ReadBytes(5); return NVarChar(len == 0xFFFF ? 0x10000 : (wire == 0xE7 || wire == 0xEF ? len : len * 2)); }
                case 0xA5: case 0xAD: { int len = r.ReadUInt16(); return VarBinary(len == 0xFFFF ? 0x10000 : len); }
                case 0x63: case 0x23: r.ReadInt32(); r.ReadBytes(5); return NVarChar(0x10000);
                case 0x22: r.ReadInt32(); return VarBinary(0x10000);
                default: throw new NotSupportedException("parameter type 0x" + wire.ToString("X2"));
            }
        }

        /// <summary>Reads a parameter value of the type read by ReadInfo.</summary>
        public object ReadValue(BinaryReader r, byte wire)
        {
            switch (wire)
            {
                case 0x30: return (int)r.ReadByte();
                case 0x34: return (int)r.ReadInt16();
                case 0x38: return r.ReadInt32();
                case 0x7F: return r.ReadInt64();
                case 0x32: return r.ReadByte() != 0;
                case 0x3B: return (double)r.ReadSingle();
                case 0x3E: return r.ReadDouble();
                case 0x3C: { long hi = r.ReadInt32(); uint lo = r.ReadUInt32(); return ((hi << 32) | lo) / 10000m; }
                case 0x7A: return r.ReadInt32() / 10000m;
                case 0x3D: return ReadDateTime(r, 8);
                case 0x3A: return ReadDateTime(r, 4);
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: case 0xA5: case 0xAD:
                    {
                        byte[] data;
                        if (Len == 0xFFFF) data = ReadPlp(r);
                        else { int len = r.ReadUInt16(); data = len == 0xFFFF ? null : r.ReadBytes(len); }
                        if (data == null) return DBNull.Value;
                        if (wire == 0xA5 || wire == 0xAD) return data;
                        // Non-Unicode text is decoded as ISO-8859-1 whatever collation the client
                        // sent, while SQL Server decodes it with the code page of that collation.
                        return wire == 0xE7 || wire == 0xEF ? Encoding.Unicode.GetString(data) : Encoding.GetEncoding(28591).GetString(data);
                    }
                case 0x63: case 0x23: case 0x22:
                    {
                        int ptr = r.ReadByte();
                        if (ptr == 0) return DBNull.Value;
                        r.ReadBytes(ptr + 8);
                        byte[] data = r.ReadBytes(r.ReadInt32());
                        if (wire == 0x22) return data;
                        return wire == 0x63 ? Encoding.Unicode.GetString(data) : Encoding.GetEncoding(28591).GetString(data);
                    }
            }
            int n = r.ReadByte();
            if (n == 0) return DBNull.Value;
            byte[] b = r.ReadBytes(n);
            switch (wire)
            {
                case 0x26: { long v = 0; for (int i = n - 1; i >= 0; i--) v = (v << 8) | b[i]; if (n == 8) return v; if (n == 4) return (int)v; if (n == 2) return (int)(short)v; return (int)v; }
                case 0x68: return b[0] != 0;
                case 0x6D: return n == 4 ? (double)BitConverter.ToSingle(b, 0) : BitConverter.ToDouble(b, 0);
                case 0x6E: return n == 4 ? BitConverter.ToInt32(b, 0) / 10000m : (((long)BitConverter.ToInt32(b, 0) << 32) | BitConverter.ToUInt32(b, 4)) / 10000m;
                case 0x6F: return ReadDateTime(new BinaryReader(new MemoryStream(b)), n);
                case 0x24: return new System.Guid(b);
                case 0x6A: case 0x6C:
                    {
                        decimal v = 0;
                        for (int i = n - 1; i >= 1; i--) v = v * 256 + b[i];
                        for (int i = 0; i < Scale; i++) v /= 10;
                        return b[0] == 0 ? -v : v;
                    }
                case 0x28: return new System.DateTime(1, 1, 1).AddDays(b[0] | (b[1] << 8) | (b[2] << 16));
                case 0x2A: case 0x2B:
                    {
                        int tl = n - 3 - (wire == 0x2B ? 2 : 0);
                        long t = 0; for (int i = tl - 1; i >= 0; i--) t = (t << 8) | b[i];
                        for (int i = Scale; i < 7; i++) t *= 10;
                        int days = b[tl] | (b[tl + 1] << 8) | (b[tl + 2] << 16);
                        return new System.DateTime(1, 1, 1).AddDays(days).AddTicks(t);
                    }
                case 0x29:
                    {
                        long t = 0; for (int i = n - 1; i >= 0; i--) t = (t << 8) | b[i];
                        for (int i = Scale; i < 7; i++) t *= 10;
                        return new System.DateTime(1900, 1, 1).AddTicks(t);
                    }
            }
            throw new NotSupportedException("parameter type 0x" + wire.ToString("X2"));
        }

        static object ReadDateTime(BinaryReader r, int n)
        {
            System.DateTime day0 = new System.DateTime(1900, 1, 1);
            if (n == 4) { int days = r.ReadUInt16(); int mins = r.ReadUInt16(); return day0.AddDays(days).AddMinutes(mins); }
            int d = r.ReadInt32(); uint ticks = r.ReadUInt32();
            return day0.AddDays(d).AddTicks((long)Math.Round(ticks * (double)TimeSpan.TicksPerSecond / 300.0));
        }

        static byte[] ReadPlp(BinaryReader r)
        {
            ulong total = r.ReadUInt64();
            if (total == ulong.MaxValue) return null;
            MemoryStream ms = new MemoryStream();
            for (int len = r.ReadInt32(); len != 0; len = r.ReadInt32()) ms.Write(r.ReadBytes(len), 0, len);
            return ms.ToArray();
        }
    }

    /// <summary>Little-endian token writer.</summary>
    class TdsWriter
    {
        public readonly MemoryStream Stream = new MemoryStream();
        public void Byte(byte b) { Stream.WriteByte(b); }
        public void Bytes(byte[] b) { Stream.Write(b, 0, b.Length); }
        public void UShort(int v) { Byte((byte)v); Byte((byte)(v >> 8)); }
        public void Int(int v) { UShort(v); UShort(v >> 16); }
        public void Long(long v) { Int((int)v); Int((int)(v >> 32)); }
        public void BVarChar(string s) { s = s ?? ""; Byte((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
        public void UsVarChar(string s) { s = s ?? ""; UShort(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

        /// <summary>Writes a token with a two-byte length, the body written by the callback.</summary>
        public void Sized(byte token, Action<TdsWriter> body)
        {
            TdsWriter inner = new TdsWriter();
            body(inner);
            Byte(token); UShort((int)inner.Stream.Length); Bytes(inner.Stream.ToArray());
        }

        public void Done(byte token, int status, int curCmd, long rows)
        {
            Byte(token); UShort(status); UShort(curCmd); Long(rows);
        }

        public void Error(bool info, int number, byte state, byte cls, string message, string proc)
        {
            Sized(info ? (byte)0xAB : (byte)0xAA, w =>
            {
                w.Int(number); w.Byte(state); w.Byte(cls); w.UsVarChar(message);
                // The line number is always 1 here, where SQL Server reports the line of the batch
                // or procedure that raised the error.
                w.BVarChar(Environment.MachineName + "\\" + Server.InstanceName); w.BVarChar(proc ?? ""); w.Int(1);
            });
        }

        public void EnvChange(byte type, string newValue, string oldValue)
        {
            Sized(0xE3, w => { w.Byte(type); w.BVarChar(newValue); w.BVarChar(oldValue); });
        }

        public void Results(ResultSet rs)
        {
            Byte(0x81); UShort(rs.Columns.Count);
            for (int i = 0; i < rs.Columns.Count; i++)
            {
                // Every column is reported as nullable with unknown updatability, whatever its
                // definition; SQL Server sends each column's real flags.
                Int(0); UShort(0x0009); // user type; nullable, updatable unknown
                rs.Types[i].WriteInfo(this);
                BVarChar(rs.Columns[i]);
            }
            foreach (object[] row in rs.Rows)
            {
                Byte(0xD1);
                for (int i = 0; i < row.Length; i++) rs.Types[i].WriteValue(this, row[i]);
            }
        }
    }

    /// <summary>A result set, typed as the client will read it.</summary>
    class ResultSet
    {
        public List<string> Columns = new List<string>();
        public List<TdsType> Types = new List<TdsType>();
        public List<object[]> Rows = new List<object[]>();
    }

    /// <summary>An error that goes back to the client as a SQL error.</summary>
    class SqlError : Exception
    {
        public int Number; public byte Class;
        public SqlError(int number, string message, byte cls = 16) : base(message) { Number = number; Class = cls; }
    }

    /// <summary>One client connection.</summary>
    class TdsSession
    {
        /// <summary>
        /// Every nvarchar column and the login's SQL collation change carry this one collation,
        /// whatever database is in use, where SQL Server reports the collation of the database or
        /// column.
        /// </summary>
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General, case-insensitive
        readonly Server server;
        readonly NetworkStream stream;
        int packetSize = 4096;
        Session session;
        string loginDatabase;
        bool resetRequested;

        public TdsSession(Server server, TcpClient client)
        {
            this.server = server;
            stream = client.GetStream();
        }

        public void Run()
        {
            try
            {
                while (true)
                {
                    byte type; byte[] msg = ReadMessage(out type);
                    if (msg == null) break;
                    if (resetRequested && session != null) { resetRequested = false; try { session.Reset(loginDatabase); } catch (SqlError) { } }
                    switch (type)
                    {
                        case 0x12: PreLogin(); break;
                        case 0x10: if (!Login(msg)) return; break;
                        case 0x01: Batch(msg); break;
                        case 0x03: Rpc(msg); break;
                        case 0x0E: TransactionManager(msg); break;
                        case 0x06: { TdsWriter w = new TdsWriter(); w.Done(0xFD, 0x20, 0, 0); Send(w); break; }
                        default: throw new IOException("unsupported packet type " + type);
                    }
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            catch (Exception ex) { Console.Error.WriteLine("session: " + ex); }
            finally
            {
                if (session != null) session.Dispose();
                stream.Close();
            }
        }

        byte[] ReadMessage(out byte type)
        {
            MemoryStream ms = new MemoryStream();
            byte[] header = new byte[8];
            type = 0;
            while (true)
            {
                if (!ReadFully(header, 8)) return null;
                type = header[0];
                if (ms.Length == 0 && (header[1] & 0x18) != 0) resetRequested = true;   // pooled connection reused: sp_reset_connection
                int len = (header[2] << 8) | header[3];
                byte[] body = new byte[len - 8];
                if (!ReadFully(body, body.Length)) return null;
                ms.Write(body, 0, body.Length);
                if ((header[1] & 0x01) != 0) return ms.ToArray();
            }
        }

        bool ReadFully(byte[] buf, int count)
        {
            int got = 0;
            while (got < count)
            {
                int n = stream.Read(buf, got, count - got);
                if (n <= 0) return false;
                got += n;
            }
            return true;
        }

        void Send(TdsWriter w)
        {
            byte[] data = w.Stream.ToArray();
            int max = packetSize - 8, offset = 0; byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - offset);
                bool last = offset + n >= data.Length;
                byte[] packet = new byte[n + 8];
                packet[0] = 0x04; packet[1] = last ? (byte)1 : (byte)0;
                packet[2] = (byte)((n + 8) >> 8); packet[3] = (byte)(n + 8);
                // Bytes 4 and 5, the SPID, stay zero in every packet here; SQL Server puts the
                // session's process id there.
                packet[6] = id++;
                Buffer.BlockCopy(data, offset, packet, 8, n);
                stream.Write(packet, 0, packet.Length);
                offset += n;
            } while (offset < data.Length);
        }

        void PreLogin()
        {
            // VERSION, ENCRYPTION (not supported), INSTOPT (instance accepted), THREADID, MARS (off)
            byte[][] options = { new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
            TdsWriter w = new TdsWriter();
            int offset = options.Length * 5 + 1;
            for (int i = 0; i < options.Length; i++)
            {
                w.Byte((byte)i); w.Byte((byte)(offset >> 8)); w.Byte((byte)offset); w.Byte(0); w.Byte((byte)options[i].Length);
                offset += options[i].Length;
            }
            w.Byte(0xFF);
            foreach (byte[] o in options) w.Bytes(o);
            Send(w);
        }

        static string LoginString(byte[] msg, int at)
        {
            int off = BitConverter.ToUInt16(msg, at), len = BitConverter.ToUInt16(msg, at + 2);
            return Encoding.Unicode.GetString(msg, off, len * 2);
        }

        bool Login(byte[] msg)
        {
            int requested = BitConverter.ToInt32(msg, 8);
            string user = LoginString(msg, 40);
            string database = LoginString(msg, 68);
            TdsWriter w = new TdsWriter();
            // Only the user name is checked; the password in LOGIN7 is never read, where SQL
            // Server rejects a wrong password with error 18456.
            if (!server.IsLogin(user))
            {
                w.Error(false, 18456, 1, 14, "Login failed for user '" + user + "'.", null);
                w.Done(0xFD, 0x02, 0, 0);
                Send(w);
                return false;
            }
            session = new Session(server);
            try
            {
                loginDatabase = string.IsNullOrEmpty(database) ? "master" : database;
                session.Use(loginDatabase);
            }
            catch (SqlError e)
            {
                w.Error(false, 4060, 1, 11, "Cannot open database \"" + database + "\" requested by the login. The login failed.", null);
                w.Error(false, 18456, 1, 14, "Login failed for user '" + user + "'.", null);
                w.Done(0xFD, 0x02, 0, 0);
                Send(w);
                return false;
            }
            if (requested >= 512 && requested <= 32767) packetSize = requested;
            w.EnvChange(1, session.Database, "master");
            w.Sized(0xE3, x => { x.Byte(7); x.Byte(5); x.Bytes(Collation); x.Byte(0); });
            w.EnvChange(4, packetSize.ToString(), "4096");
            // TDS 7.4 is acknowledged whatever version the client asked for, where SQL Server
            // answers with the version both sides support.
            w.Sized(0xAD, x => { x.Byte(1); x.Bytes(new byte[] { 0x74, 0, 0, 4 }); x.BVarChar("Microsoft SQL Server"); x.Bytes(new byte[] { 15, 0, 0x07, 0xD0 }); });
            w.Done(0xFD, 0, 0, 0);
            Send(w);
            return true;
        }

        static int SkipHeaders(byte[] msg)
        {
            return BitConverter.ToInt32(msg, 0);
        }

        void Batch(byte[] msg)
        {
            int start = SkipHeaders(msg);
            string sql = Encoding.Unicode.GetString(msg, start, msg.Length - start);
            TdsWriter w = new TdsWriter();
            string oldDb = session.Database;
            if (Trace) Console.Error.WriteLine("batch [" + session.Database + "]: " + sql);
            try
            {
                session.ExecuteBatch(sql, new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase), w, false);
                if (!string.Equals(oldDb, session.Database, StringComparison.OrdinalIgnoreCase)) w.EnvChange(1, session.Database, oldDb);
                w.Done(0xFD, 0, 0, 0);
            }
            catch (Exception ex)
            {
                SqlError e = ex as SqlError ?? new SqlError(50000, ex.Message);
                if (Trace) Console.Error.WriteLine("  error " + e.Number + ": " + e.Message);
                w.Error(false, e.Number, 1, e.Class, e.Message, null);
                w.Done(0xFD, 0x02, 0, 0);
            }
            Send(w);
        }

        static readonly bool Trace = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") == "1";

        void Rpc(byte[] msg)
        {
            BinaryReader r = new BinaryReader(new MemoryStream(msg));
            r.ReadBytes(SkipHeaders(msg));
            TdsWriter w = new TdsWriter();
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                string proc;
                int nameLen = r.ReadUInt16();
                if (nameLen == 0xFFFF)
                {
                    int id = r.ReadUInt16();
                    proc = id == 10 ? "sp_executesql" : id == 12 ? "sp_prepexec" : "sp_id" + id;
                }
                else proc = Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2));
                r.ReadUInt16(); // option flags
                List<Variable> args = new List<Variable>();
                while (r.BaseStream.Position < r.BaseStream.Length)
                {
                    byte next = (byte)r.PeekChar();
                    if (next == 0x80 || next == 0xFF) { r.ReadByte(); break; }
                    int n = r.ReadByte();
                    string name = Encoding.Unicode.GetString(r.ReadBytes(n * 2));
                    byte status = r.ReadByte();
                    byte wire;
                    TdsType t = TdsType.ReadInfo(r, out wire);
                    object value = t.ReadValue(r, wire);
                    args.Add(new Variable { Name = name, Type = t, Value = value, Output = (status & 1) != 0 });
                }
                RunRpc(proc, args, w);
            }
            Send(w);
        }

        void RunRpc(string proc, List<Variable> args, TdsWriter w)
        {
            string oldDb = session.Database;
            if (Trace) Console.Error.WriteLine("rpc [" + session.Database + "]: " + proc + (args.Count > 0 ? " " + args[0].Value : ""));
            try
            {
                int ret;
                if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                {
                    Dictionary<string, Variable> vars = new Dictionary<string, Variable>(StringComparer.OrdinalIgnoreCase);
                    for (int i = 2; i < args.Count; i++) vars[args[i].Name] = args[i];
                    session.ExecuteBatch(Convert.ToString(args[0].Value), vars, w, true);
                    ret = 0;
                }
                else ret = session.ExecuteProcedure(proc, args, w);
                if (!string.Equals(oldDb, session.Database, StringComparison.OrdinalIgnoreCase)) w.EnvChange(1, session.Database, oldDb);
                w.Byte(0x79); w.Int(ret);
                for (int i = 0; i < args.Count; i++)
                {
                    Variable a = args[i];
                    if (!a.Output || proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) && i < 2) continue;
                    w.Byte(0xAC); w.UShort(i); w.BVarChar(a.Name); w.Byte(1); w.Int(0); w.UShort(0x0009);
                    TdsType t = a.Type.IsString && a.Type.Len != 0xFFFF ? TdsType.NVarChar(8000) : a.Type;
                    t.WriteInfo(w);
                    t.WriteValue(w, t.Coerce(a.Value));
                }
                w.Done(0xFE, 0, 0xE0, 0);
            }
            catch (Exception ex)
            {
                SqlError e = ex as SqlError ?? new SqlError(50000, ex.Message);
                if (Trace) Console.Error.WriteLine("  error " + e.Number + ": " + e.Message);
                w.Error(false, e.Number, 1, e.Class, e.Message, proc);
                w.Done(0xFE, 0x02, 0xE0, 0);
            }
        }

        void TransactionManager(byte[] msg)
        {
            int start = SkipHeaders(msg);
            int request = BitConverter.ToUInt16(msg, start);
            TdsWriter w = new TdsWriter();
            // Every transaction gets the same descriptor 1, where SQL Server hands out a distinct
            // descriptor for each transaction.
            byte[] descriptor = BitConverter.GetBytes((long)1);
            try
            {
                switch (request)
                {
                    case 5: // begin
                        session.Begin();
                        w.Sized(0xE3, x => { x.Byte(8); x.Byte(8); x.Bytes(descriptor); x.Byte(0); });
                        break;
                    case 7: case 8: // commit, rollback
                        if (request == 7) session.Commit(); else session.Rollback();
                        w.Sized(0xE3, x => { x.Byte(request == 7 ? (byte)9 : (byte)10); x.Byte(0); x.Byte(8); x.Bytes(descriptor); });
                        break;
                    // Save points and the other transaction manager requests are refused with
                    // error 40000 here, though SQL Server carries them out.
                    default: throw new SqlError(40000, "Transaction request " + request + " is not supported.");
                }
                w.Done(0xFD, 0, 0, 0);
            }
            catch (SqlError e)
            {
                w.Error(false, e.Number, 1, e.Class, e.Message, null);
                w.Done(0xFD, 0x02, 0, 0);
            }
            Send(w);
        }
    }
}
