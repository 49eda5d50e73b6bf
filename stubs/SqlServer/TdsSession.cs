// Stand-in for Microsoft SQL Server: one client session of the TDS listener. It reads the client's TDS
// messages (pre-login, login, SQL batch, RPC, transaction manager, attention) and answers them with what
// PostgreSQL returns for the same request through its own Npgsql connection.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using Npgsql;
using NpgsqlTypes;

namespace SqlServer
{
    sealed class TdsSession
    {
        const ushort DoneMore = 0x0001, DoneError = 0x0002, DoneCount = 0x0010, DoneAttention = 0x0020;
        const byte TokenDone = 0xFD, TokenDoneProc = 0xFE, TokenDoneInProc = 0xFF;
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        static readonly Encoding Ansi = Encoding.GetEncoding(1252);

        readonly TcpClient client;
        readonly NetworkStream net;
        readonly string postgreSql;
        readonly int spid;
        readonly MemoryStream output = new MemoryStream();
        readonly BinaryWriter w;
        readonly Dictionary<string, string[]> argTypes = new Dictionary<string, string[]>();
        NpgsqlConnection pg;
        NpgsqlTransaction tx;
        long txId;
        byte packetId;

        public TdsSession(TcpClient client, string postgreSql, int spid)
        {
            this.client = client;
            this.net = client.GetStream();
            this.postgreSql = postgreSql;
            this.spid = spid;
            this.w = new BinaryWriter(output, Encoding.Unicode);
        }

        public void Run()
        {
            try
            {
                byte type, status;
                byte[] message;
                while ((message = ReadMessage(out type, out status)) != null)
                {
                    if ((status & 0x18) != 0) ResetConnection();
                    var r = new TdsReader(message);
                    switch (type)
                    {
                        case 0x12: PreLogin(); break;
                        case 0x10: Login(r); break;
                        case 0x01: r.SkipAllHeaders(); Batch(r.Chars((message.Length - r.Pos) / 2)); break;
                        case 0x03: Rpc(r); break;
                        case 0x0E: TransactionManager(r); break;
                        case 0x06: Done(TokenDone, DoneAttention, 0, 0); break;
                        default: throw new InvalidDataException("TDS packet type " + type);
                    }
                    Flush();
                }
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("session {0}: {1}", spid, e);
            }
            finally
            {
                client.Close();
                if (pg != null) pg.Dispose();
            }
        }

        // ---- packets ----

        byte[] ReadMessage(out byte type, out byte status)
        {
            var message = new MemoryStream();
            type = status = 0;
            var header = new byte[8];
            for (bool first = true; ; first = false)
            {
                if (!ReadFully(header, 8)) return null;
                if (first) { type = header[0]; status = header[1]; }
                int length = (header[2] << 8) | header[3];
                var body = new byte[length - 8];
                if (!ReadFully(body, body.Length)) return null;
                message.Write(body, 0, body.Length);
                if ((header[1] & 0x01) != 0) return message.ToArray();
            }
        }

        bool ReadFully(byte[] buffer, int count)
        {
            for (int got = 0, n; got < count; got += n)
                if ((n = net.Read(buffer, got, count - got)) <= 0) return false;
            return true;
        }

        void Flush()
        {
            byte[] data = output.ToArray();
            output.SetLength(0);
            const int max = 4096 - 8;
            for (int offset = 0; offset < data.Length || offset == 0; offset += max)
            {
                int n = Math.Min(max, data.Length - offset);
                bool last = offset + n >= data.Length;
                var packet = new byte[n + 8];
                packet[0] = 0x04;
                packet[1] = (byte)(last ? 1 : 0);
                packet[2] = (byte)((n + 8) >> 8); packet[3] = (byte)(n + 8);
                packet[4] = (byte)(spid >> 8); packet[5] = (byte)spid;
                packet[6] = ++packetId;
                Buffer.BlockCopy(data, offset, packet, 8, n);
                net.Write(packet, 0, packet.Length);
                if (last) break;
            }
        }

        // ---- pre-login, login, reset ----

        void PreLogin()
        {
            // VERSION, ENCRYPTION = not supported, INSTOPT, THREADID (empty), MARS = off; offsets big-endian.
            byte[] options = { 0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, 0xFF };
            w.Write(options);
            w.Write(new byte[] { 15, 0, 0x07, 0xD0, 0, 0, 0x02, 0x00, 0x00 });
        }

        void Login(TdsReader r)
        {
            // Only the database name is read from the login. User name and password are never
            // checked, unlike in SQL Server: the login fails only when the PostgreSQL connection
            // cannot open, and the database it uses comes from the connection string.
            r.Pos = 68;
            int databaseOffset = r.U16(), databaseLength = r.U16();
            r.Pos = databaseOffset;
            string database = databaseLength > 0 ? r.Chars(databaseLength) : "master";
            try
            {
                pg = new NpgsqlConnection(postgreSql);
                pg.Open();
            }
            catch (Exception e)
            {
                Error(18456, "Login failed: " + e.Message, "");
                Done(TokenDone, DoneError, 0, 0);
                return;
            }
            EnvString(1, database, "master");
            EnvString(2, "us_english", "");
            EnvBytes(7, Collation, new byte[0]);
            EnvString(4, "8000", "4096");
            string name = "Microsoft SQL Server";
            w.Write((byte)0xAD);
            w.Write((ushort)(1 + 4 + 1 + name.Length * 2 + 4));
            w.Write((byte)1);
            w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            BVarChar(name);
            w.Write(new byte[] { 15, 0, 0x07, 0xD0 });
            Done(TokenDone, 0, 0, 0);
        }

        // A pooled connection reused: roll back what the session left open.
        void ResetConnection()
        {
            // Only an open transaction is undone. The PostgreSQL connection keeps the rest of its
            // session state, such as settings and temporary tables, while a reset in SQL Server
            // clears these too.
            if (tx != null)
            {
                tx.Rollback();
                tx = null;
            }
            EnvBytes(18, new byte[0], new byte[0]);
        }

        // ---- transactions ----

        void TransactionManager(TdsReader r)
        {
            r.SkipAllHeaders();
            ushort request = r.U16();
            try
            {
                byte[] descriptor = BitConverter.GetBytes(txId);
                // A begin request's isolation level and transaction name are not read, and any
                // other request, such as a savepoint, throws. SQL Server honours all of these.
                switch (request)
                {
                    case 5: // TM_BEGIN_XACT
                        tx = pg.BeginTransaction();
                        EnvBytes(8, BitConverter.GetBytes(++txId), new byte[0]);
                        break;
                    case 7: // TM_COMMIT_XACT
                        if (tx != null) tx.Commit();
                        tx = null;
                        EnvBytes(9, new byte[0], descriptor);
                        break;
                    case 8: // TM_ROLLBACK_XACT
                        if (tx != null) tx.Rollback();
                        tx = null;
                        EnvBytes(10, new byte[0], descriptor);
                        break;
                    default:
                        throw new NotSupportedException("transaction request " + request);
                }
                Done(TokenDone, 0, 0, 0);
            }
            catch (Exception e)
            {
                SendError(e, "");
                Done(TokenDone, DoneError, 0, 0);
            }
        }

        // ---- SQL batch, RPC ----

        void Batch(string sql)
        {
            try
            {
                // The T-SQL text reaches PostgreSQL with only bracketed names rewritten. Syntax
                // that only SQL Server accepts fails there and comes back to the client as an
                // error.
                using (var cmd = new NpgsqlCommand(Translate(sql), pg))
                    Execute(cmd, false, TokenDone);
                Done(TokenDone, 0, 0, 0);
            }
            catch (Exception e)
            {
                SendError(e, "");
                Done(TokenDone, DoneError, 0, 0);
            }
        }

        void Rpc(TdsReader r)
        {
            r.SkipAllHeaders();
            ushort nameLength = r.U16();
            // A procedure sent by id is recognized only for the one id mapped here. SQL Server
            // also accepts its other well-known procedure ids, which this stub names "?" and then
            // fails to run.
            string name = nameLength == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "?") : r.Chars(nameLength);
            r.U16(); // option flags
            var names = new List<string>();
            var values = new List<object>();
            while (r.Pos < r.Length && r.Peek() != 0xFF && r.Peek() != 0x80)
            {
                names.Add(r.Chars(r.U8()).TrimStart('@'));
                // The status flags are skipped, so output parameters are never sent back as SQL
                // Server would send them. Stored procedure arguments are later bound by position,
                // not by name.
                r.U8(); // status flags
                values.Add(r.Value());
            }
            string proc = name.Replace("[", "").Replace("]", "");
            proc = proc.Substring(proc.LastIndexOf('.') + 1);
            NpgsqlTransaction own = null;
            try
            {
                if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                {
                    using (var cmd = new NpgsqlCommand(Translate((string)values[0]), pg))
                    {
                        // The second value, the parameter declaration list, is not used. Unlike in
                        // SQL Server, the statement's parameters take their types from the values
                        // sent.
                        for (int i = 2; i < values.Count; i++)
                            cmd.Parameters.Add(Parameter(names[i], values[i]));
                        Execute(cmd, false, TokenDoneInProc);
                    }
                }
                else
                {
                    // A stored procedure is the PostgreSQL function of the same (lower-case) name, arguments
                    // by position, each cast to the function's argument type. Refcursors are fetched inside
                    // a transaction: the client's, or one of its own for this call.
                    string function = proc.ToLowerInvariant();
                    string[] types = ArgumentTypes(function, values.Count);
                    var sql = new StringBuilder("SELECT * FROM ").Append(QuoteIdent(function)).Append('(');
                    for (int i = 0; i < values.Count; i++)
                    {
                        sql.Append(i > 0 ? ", " : "").Append("@p").Append(i + 1);
                        if (types != null && i < types.Length) sql.Append("::").Append(types[i]);
                    }
                    if (tx == null) own = pg.BeginTransaction();
                    using (var cmd = new NpgsqlCommand(sql.Append(')').ToString(), pg))
                    {
                        for (int i = 0; i < values.Count; i++)
                            cmd.Parameters.Add(Parameter("p" + (i + 1), values[i]));
                        Execute(cmd, true, TokenDoneInProc);
                    }
                    if (own != null) own.Commit();
                }
                // The return status is always 0, not the procedure's own return value as SQL
                // Server sends it.
                w.Write((byte)0x79); // RETURNSTATUS
                w.Write(0);
                Done(TokenDoneProc, 0, 0, 0);
            }
            catch (Exception e)
            {
                if (own != null && !own.IsCompleted) own.Rollback();
                SendError(e, proc);
                Done(TokenDoneProc, DoneError, 0, 0);
            }
        }

        string[] ArgumentTypes(string function, int count)
        {
            string key = function + "/" + count;
            string[] types;
            if (argTypes.TryGetValue(key, out types)) return types;
            using (var cmd = new NpgsqlCommand(
                "SELECT ARRAY(SELECT format_type(t, NULL) FROM unnest(p.proargtypes::oid[]) WITH ORDINALITY a(t, n) ORDER BY n) " +
                "FROM pg_proc p WHERE p.proname = @name AND pg_function_is_visible(p.oid) " +
                "ORDER BY p.pronargs = @count DESC, p.pronargs LIMIT 1", pg))
            {
                cmd.Parameters.AddWithValue("name", function);
                cmd.Parameters.AddWithValue("count", (short)count);
                types = cmd.ExecuteScalar() as string[];
            }
            if (types != null) argTypes[key] = types;
            return types;
        }

        static NpgsqlParameter Parameter(string name, object value)
        {
            // Strings and NULLs go as PostgreSQL's "unknown", so that the server fits them to the column or
            // argument they meet, as SQL Server converts them implicitly; other values keep their type.
            var p = new NpgsqlParameter(name, value);
            if (value is string || value is DBNull) p.NpgsqlDbType = NpgsqlDbType.Unknown;
            return p;
        }

        // T-SQL [bracket] names become "quoted" names; string literals and quoted names pass unchanged.
        static string Translate(string sql)
        {
            var sb = new StringBuilder(sql.Length);
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'' || c == '"')
                {
                    int end = sql.IndexOf(c, i + 1);
                    if (end < 0) end = sql.Length - 1;
                    sb.Append(sql, i, end - i + 1);
                    i = end;
                }
                else if (c == '[')
                {
                    var name = new StringBuilder();
                    for (i++; i < sql.Length; i++)
                    {
                        if (sql[i] == ']')
                        {
                            if (i + 1 < sql.Length && sql[i + 1] == ']') i++;
                            else break;
                        }
                        name.Append(sql[i]);
                    }
                    sb.Append(QuoteIdent(name.ToString()));
                }
                else sb.Append(c);
            }
            return sb.ToString();
        }

        static string QuoteIdent(string name)
        {
            return "\"" + name.Replace("\"", "\"\"") + "\"";
        }

        // ---- results ----

        void Execute(NpgsqlCommand cmd, bool cursors, byte doneToken)
        {
            var cursorNames = new List<string>();
            using (NpgsqlDataReader reader = cmd.ExecuteReader())
            {
                do
                {
                    if (reader.FieldCount == 0) continue;
                    if (reader.FieldCount == 1 && reader.GetDataTypeName(0) == "void")
                    {
                        while (reader.Read()) { }
                        continue;
                    }
                    if (cursors && Enumerable.Range(0, reader.FieldCount).All(i => reader.GetDataTypeName(i) == "refcursor"))
                    {
                        while (reader.Read())
                            for (int i = 0; i < reader.FieldCount; i++)
                                if (!reader.IsDBNull(i)) cursorNames.Add(reader.GetString(i));
                        continue;
                    }
                    ResultSet(reader, doneToken);
                } while (reader.NextResult());
            }
            foreach (NpgsqlStatement statement in cmd.Statements)
            {
                if (statement.StatementType == StatementType.Insert) Done(doneToken, DoneMore | DoneCount, 0xC3, statement.Rows);
                else if (statement.StatementType == StatementType.Delete) Done(doneToken, DoneMore | DoneCount, 0xC4, statement.Rows);
                else if (statement.StatementType == StatementType.Update) Done(doneToken, DoneMore | DoneCount, 0xC5, statement.Rows);
            }
            foreach (string cursor in cursorNames)
            {
                using (var fetch = new NpgsqlCommand("FETCH ALL FROM " + QuoteIdent(cursor), pg))
                using (NpgsqlDataReader reader = fetch.ExecuteReader())
                    ResultSet(reader, doneToken);
            }
        }

        enum Kind { Int16, Int32, Int64, Bit, Real, Float, Decimal, DateTime, Guid, Binary, String }

        void ResultSet(NpgsqlDataReader reader, byte doneToken)
        {
            int count = reader.FieldCount;
            var kinds = new Kind[count];
            for (int i = 0; i < count; i++)
                kinds[i] = KindOf(reader.GetFieldType(i));
            var rows = new List<object[]>();
            while (reader.Read())
            {
                var row = new object[count];
                for (int i = 0; i < count; i++)
                    row[i] = reader.IsDBNull(i) ? null : kinds[i] == Kind.String ? Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture) : reader.GetValue(i);
                rows.Add(row);
            }

            w.Write((byte)0x81); // COLMETADATA
            w.Write((ushort)count);
            var scales = new byte[count];
            for (int i = 0; i < count; i++)
            {
                // Every column is described as nullable, strings and binaries as (max) columns,
                // and decimals with precision 38. SQL Server describes each column by its declared
                // type and length instead.
                w.Write(0u);                 // user type
                w.Write((ushort)0x0009);     // nullable, updateable unknown
                switch (kinds[i])
                {
                    case Kind.Int16: w.Write(new byte[] { 0x26, 2 }); break;
                    case Kind.Int32: w.Write(new byte[] { 0x26, 4 }); break;
                    case Kind.Int64: w.Write(new byte[] { 0x26, 8 }); break;
                    case Kind.Bit: w.Write(new byte[] { 0x68, 1 }); break;
                    case Kind.Real: w.Write(new byte[] { 0x6D, 4 }); break;
                    case Kind.Float: w.Write(new byte[] { 0x6D, 8 }); break;
                    case Kind.DateTime: w.Write(new byte[] { 0x6F, 8 }); break;
                    case Kind.Guid: w.Write(new byte[] { 0x24, 16 }); break;
                    case Kind.Binary: w.Write(new byte[] { 0xA5, 0xFF, 0xFF }); break;
                    case Kind.String: w.Write(new byte[] { 0xE7, 0xFF, 0xFF }); w.Write(Collation); break;
                    case Kind.Decimal:
                        foreach (object[] row in rows)
                            if (row[i] != null) scales[i] = Math.Max(scales[i], (byte)(decimal.GetBits((decimal)row[i])[3] >> 16));
                        w.Write(new byte[] { 0x6A, 17, 38, scales[i] });
                        break;
                }
                BVarChar(reader.GetName(i));
            }

            foreach (object[] row in rows)
            {
                w.Write((byte)0xD1); // ROW
                for (int i = 0; i < count; i++)
                {
                    object v = row[i];
                    if (v == null)
                    {
                        if (kinds[i] == Kind.Binary || kinds[i] == Kind.String) w.Write(ulong.MaxValue);
                        else w.Write((byte)0);
                        continue;
                    }
                    switch (kinds[i])
                    {
                        case Kind.Int16: w.Write((byte)2); w.Write((short)v); break;
                        case Kind.Int32: w.Write((byte)4); w.Write((int)v); break;
                        case Kind.Int64: w.Write((byte)8); w.Write((long)v); break;
                        case Kind.Bit: w.Write((byte)1); w.Write((bool)v); break;
                        case Kind.Real: w.Write((byte)4); w.Write((float)v); break;
                        case Kind.Float: w.Write((byte)8); w.Write((double)v); break;
                        case Kind.Guid: w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); break;
                        case Kind.Binary: Plp((byte[])v); break;
                        case Kind.String: Plp(Encoding.Unicode.GetBytes((string)v)); break;
                        case Kind.DateTime:
                            var dt = (DateTime)v;
                            long ticks300 = (long)Math.Round(dt.TimeOfDay.Ticks * 3 / 100000.0);
                            int days = (dt.Date - new DateTime(1900, 1, 1)).Days;
                            if (ticks300 >= 300L * 86400) { days++; ticks300 = 0; }
                            w.Write((byte)8); w.Write(days); w.Write((uint)ticks300);
                            break;
                        case Kind.Decimal:
                            // Adding a zero of the column's scale gives the value that scale.
                            int[] bits = decimal.GetBits((decimal)v + new decimal(0, 0, 0, false, scales[i]));
                            w.Write((byte)17); w.Write((byte)(bits[3] < 0 ? 0 : 1));
                            w.Write(bits[0]); w.Write(bits[1]); w.Write(bits[2]); w.Write(0);
                            break;
                    }
                }
            }
            Done(doneToken, DoneMore | DoneCount, 0xC1, (ulong)rows.Count);
        }

        static Kind KindOf(Type type)
        {
            if (type == typeof(short)) return Kind.Int16;
            if (type == typeof(int)) return Kind.Int32;
            if (type == typeof(long)) return Kind.Int64;
            if (type == typeof(bool)) return Kind.Bit;
            if (type == typeof(float)) return Kind.Real;
            if (type == typeof(double)) return Kind.Float;
            if (type == typeof(decimal)) return Kind.Decimal;
            if (type == typeof(DateTime)) return Kind.DateTime;
            if (type == typeof(Guid)) return Kind.Guid;
            if (type == typeof(byte[])) return Kind.Binary;
            return Kind.String;
        }

        // A (max) value as partially length-prefixed data: total length, one chunk, terminator.
        void Plp(byte[] data)
        {
            w.Write((ulong)data.Length);
            if (data.Length > 0) { w.Write(data.Length); w.Write(data); }
            w.Write(0);
        }

        // ---- tokens ----

        void Done(byte token, ushort status, ushort command, ulong rows)
        {
            w.Write(token);
            w.Write(status);
            w.Write(command);
            w.Write(rows);
        }

        static readonly Dictionary<string, int> ErrorNumbers = new Dictionary<string, int>
        {
            { "42883", 2812 }, { "42P01", 208 }, { "42703", 207 }, { "42601", 102 },
            { "23505", 2627 }, { "23503", 547 }, { "23502", 515 },
        };

        void SendError(Exception e, string proc)
        {
            Console.Error.WriteLine("session {0}: {1}", spid, e.Message);
            int number;
            var pe = e as PostgresException;
            // Any failure whose SQLSTATE has no entry above, and any exception not raised by
            // PostgreSQL, reaches the client as error 50000 rather than as a SQL Server error
            // number of its own.
            if (pe == null || !ErrorNumbers.TryGetValue(pe.SqlState, out number)) number = 50000;
            Error(number, e.Message, proc);
        }

        void Error(int number, string message, string proc)
        {
            if (proc.Length > 128) proc = proc.Substring(0, 128);
            w.Write((byte)0xAA);
            w.Write((ushort)(4 + 1 + 1 + 2 + message.Length * 2 + 1 + 1 + proc.Length * 2 + 4));
            // State, class and line are fixed and the server name is empty. SQL Server reports
            // each error's own values for these.
            w.Write(number);
            w.Write((byte)1);   // state
            w.Write((byte)16);  // class
            w.Write((ushort)message.Length);
            w.Write(Encoding.Unicode.GetBytes(message));
            BVarChar("");       // server
            BVarChar(proc);
            w.Write(1);         // line
        }

        void EnvString(byte type, string newValue, string oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((ushort)(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2));
            w.Write(type);
            BVarChar(newValue);
            BVarChar(oldValue);
        }

        void EnvBytes(byte type, byte[] newValue, byte[] oldValue)
        {
            w.Write((byte)0xE3);
            w.Write((ushort)(1 + 1 + newValue.Length + 1 + oldValue.Length));
            w.Write(type);
            w.Write((byte)newValue.Length); w.Write(newValue);
            w.Write((byte)oldValue.Length); w.Write(oldValue);
        }

        void BVarChar(string s)
        {
            w.Write((byte)s.Length);
            w.Write(Encoding.Unicode.GetBytes(s));
        }

        // ---- reading a request ----

        sealed class TdsReader
        {
            readonly byte[] data;
            public int Pos;

            public TdsReader(byte[] data) { this.data = data; }

            public int Length { get { return data.Length; } }
            public byte Peek() { return data[Pos]; }
            public byte U8() { return data[Pos++]; }
            public ushort U16() { Pos += 2; return BitConverter.ToUInt16(data, Pos - 2); }
            public int I32() { Pos += 4; return BitConverter.ToInt32(data, Pos - 4); }
            public ulong U64() { Pos += 8; return BitConverter.ToUInt64(data, Pos - 8); }
            public byte[] Bytes(int n) { var b = new byte[n]; Buffer.BlockCopy(data, Pos, b, 0, n); Pos += n; return b; }
            public string Chars(int n) { Pos += n * 2; return Encoding.Unicode.GetString(data, Pos - n * 2, n * 2); }

            // ALL_HEADERS: total length (itself included), then the headers (transaction descriptor).
            public void SkipAllHeaders() { Pos += BitConverter.ToInt32(data, Pos); }

            public ulong UInt(int n)
            {
                ulong v = 0;
                for (int i = 0; i < n; i++) v |= (ulong)data[Pos + i] << (8 * i);
                Pos += n;
                return v;
            }

            // A parameter's TYPE_INFO and value, as the value Npgsql is to send.
            public object Value()
            {
                byte type = U8();
                int len;
                switch (type)
                {
                    case 0x26: // INTN
                        U8(); len = U8();
                        if (len == 0) return DBNull.Value;
                        long n = (long)UInt(len);
                        if (len == 1 || len == 2) return (short)n;
                        if (len == 4) return (int)n;
                        return n;
                    case 0x68: // BITN
                        U8(); len = U8();
                        return len == 0 ? (object)DBNull.Value : U8() != 0;
                    case 0x6D: // FLTN
                        U8(); len = U8();
                        if (len == 0) return DBNull.Value;
                        Pos += len;
                        return len == 4 ? (object)BitConverter.ToSingle(data, Pos - 4) : BitConverter.ToDouble(data, Pos - 8);
                    case 0x6E: // MONEYN
                        U8(); len = U8();
                        if (len == 0) return DBNull.Value;
                        if (len == 4) return I32() / 10000m;
                        long high = I32();
                        return ((high << 32) | (uint)I32()) / 10000m;
                    case 0x6F: // DATETIMN
                        U8(); len = U8();
                        if (len == 0) return DBNull.Value;
                        if (len == 4) return new DateTime(1900, 1, 1).AddDays(U16()).AddMinutes(U16());
                        int days = I32();
                        uint ticks300 = (uint)I32();
                        return new DateTime(1900, 1, 1).AddDays(days).AddTicks((long)Math.Round(ticks300 * 100000.0 / 3));
                    case 0x2A: // DATETIME2N
                        int scale = U8();
                        len = U8();
                        if (len == 0) return DBNull.Value;
                        ulong time = UInt(len - 3);
                        int date = (int)UInt(3);
                        return new DateTime(1, 1, 1).AddDays(date).AddTicks((long)time * (long)Math.Pow(10, 7 - scale));
                    case 0x24: // GUIDN
                        U8(); len = U8();
                        return len == 0 ? (object)DBNull.Value : new Guid(Bytes(16));
                    case 0x6A: // DECIMALN
                    case 0x6C: // NUMERICN
                        U8(); U8();
                        byte decimalScale = U8();
                        len = U8();
                        if (len == 0) return DBNull.Value;
                        bool negative = U8() == 0;
                        byte[] m = new byte[16];
                        Buffer.BlockCopy(data, Pos, m, 0, len - 1);
                        Pos += len - 1;
                        return new decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), negative, decimalScale);
                    case 0xE7: // NVARCHAR
                    case 0xEF: // NCHAR
                    case 0xA7: // BIGVARCHAR
                    case 0xAF: // BIGCHAR
                    case 0xA5: // BIGVARBINARY
                    case 0xAD: // BIGBINARY
                        bool max = U16() == 0xFFFF;
                        if (type != 0xA5 && type != 0xAD) Pos += 5; // collation
                        byte[] bytes = max ? PlpBytes() : ShortBytes();
                        return Decode(type, bytes);
                    case 0x63: // NTEXT
                    case 0x23: // TEXT
                    case 0x22: // IMAGE
                        I32();
                        if (type != 0x22) Pos += 5;
                        len = I32();
                        return Decode(type, len < 0 ? null : Bytes(len));
                    default:
                        // Parameter types not listed above, which SQL Server would accept, throw
                        // here and end the session.
                        throw new NotSupportedException("parameter type 0x" + type.ToString("X2"));
                }
            }

            byte[] ShortBytes()
            {
                int len = U16();
                return len == 0xFFFF ? null : Bytes(len);
            }

            byte[] PlpBytes()
            {
                if (U64() == ulong.MaxValue) return null;
                var ms = new MemoryStream();
                for (int chunk; (chunk = I32()) != 0; ) ms.Write(Bytes(chunk), 0, chunk);
                return ms.ToArray();
            }

            static object Decode(byte type, byte[] bytes)
            {
                if (bytes == null) return DBNull.Value;
                if (type == 0xE7 || type == 0xEF || type == 0x63) return Encoding.Unicode.GetString(bytes);
                if (type == 0xA7 || type == 0xAF || type == 0x23) return Ansi.GetString(bytes);
                return bytes;
            }
        }
    }
}
