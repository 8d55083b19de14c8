// Stand-in for SQL Server, written for this project: one client connection speaking TDS 7.4 to SqlClient:
// PRELOGIN (no encryption), LOGIN7, SQL batch, RPC sp_executesql, transaction-manager requests, attention.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    sealed class TdsSession
    {
        const string ServerName = "STANDIN";
        static readonly byte[] Empty = new byte[0];
        readonly TcpClient client;
        readonly NetworkStream stream;
        readonly Engine engine;
        readonly SessionState st = new SessionState();
        int packetSize = 4096;
        byte packetId;

        public TdsSession(TcpClient client, Engine engine, int spid)
        {
            this.client = client;
            this.engine = engine;
            stream = client.GetStream();
            st.Spid = spid;
        }

        public void Run()
        {
            try
            {
                while (true)
                {
                    var msg = ReadMessage(out byte type, out byte status);
                    if (msg == null) break;
                    var w = new TdsWriter();
                    int newPacketSize = 0;
                    try
                    {
                        if ((status & 0x18) != 0) Reset((status & 0x08) != 0);
                        switch (type)
                        {
                            case 0x12: PreLogin(w); break;
                            case 0x10: newPacketSize = Login(msg, w); break;
                            case 0x01: Batch(msg, w); break;
                            case 0x03: Rpc(msg, w); break;
                            case 0x0E: TransactionManager(msg, w); break;
                            // Attention gets only the acknowledging DONE. Each request here is
                            // finished before the next message is read, so nothing is cancelled,
                            // whereas SQL Server stops the batch that is running.
                            case 0x06: w.Done(TdsWriter.DONE, TdsWriter.ATTN, 0, 0); break;
                            default: throw new SqlError(4002, "The stand-in does not support TDS packet type 0x" + type.ToString("X2") + ".");
                        }
                    }
                    catch (SqlError e)
                    {
                        w = new TdsWriter();
                        w.Error(e.Number, 16, e.Message, ServerName);
                        w.Done(TdsWriter.DONE, TdsWriter.ERROR, 0, 0);
                    }
                    Send(w.ToArray());
                    if (newPacketSize > 0) packetSize = newPacketSize;
                }
            }
            catch (IOException) { }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
            finally
            {
                try { lock (engine.Gate) if (st.Tran != null) engine.End(st, false); } catch (Exception) { }
                client.Close();
            }
        }

        void Reset(bool rollback)
        {
            // On a reset flag this stub only puts back the login database and, when 0x08 is set
            // and a transaction is open, rolls that transaction back; SQL Server also resets SET
            // options, temporary tables and other session state.
            st.Db = st.LoginDb;
            if (rollback && st.Tran != null) lock (engine.Gate) engine.End(st, false);
        }

        // ---- packets ----

        byte[] ReadExact(int n)
        {
            var b = new byte[n];
            for (int off = 0; off < n; )
            {
                int k = stream.Read(b, off, n - off);
                if (k <= 0) return null;
                off += k;
            }
            return b;
        }

        byte[] ReadMessage(out byte type, out byte status)
        {
            type = status = 0;
            var ms = new MemoryStream();
            for (bool first = true; ; first = false)
            {
                var h = ReadExact(8);
                if (h == null) return null;
                int len = h[2] << 8 | h[3];
                if (len < 8) throw new IOException("bad TDS packet length");
                var body = ReadExact(len - 8);
                if (body == null) return null;
                if (first) { type = h[0]; status = h[1]; }
                ms.Write(body, 0, body.Length);
                if ((h[1] & 1) != 0) return ms.ToArray();
            }
        }

        void Send(byte[] data)
        {
            int max = packetSize - 8, off = 0;
            do
            {
                int n = Math.Min(max, data.Length - off);
                var p = new byte[n + 8];
                p[0] = 0x04; p[1] = (byte)(off + n >= data.Length ? 1 : 0);
                p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
                p[4] = (byte)(st.Spid >> 8); p[5] = (byte)st.Spid; p[6] = ++packetId;
                Buffer.BlockCopy(data, off, p, 8, n);
                stream.Write(p, 0, p.Length);
                off += n;
            } while (off < data.Length);
        }

        // ---- login ----

        void PreLogin(TdsWriter w)
        {
            // The stub answers that encryption is not supported and that MARS is off, whereas SQL
            // Server normally encrypts at least the login and supports MARS.
            var opts = new List<KeyValuePair<byte, byte[]>>
            {
                new KeyValuePair<byte, byte[]>(0, new byte[] { 13, 0, 0x13, 0xA2, 0, 0 }),   // VERSION 13.0.5026
                new KeyValuePair<byte, byte[]>(1, new byte[] { 2 }),                           // ENCRYPT_NOT_SUP
                new KeyValuePair<byte, byte[]>(2, new byte[] { 0 }),                           // INSTOPT
                new KeyValuePair<byte, byte[]>(3, Empty),                                      // THREADID
                new KeyValuePair<byte, byte[]>(4, new byte[] { 0 }),                           // MARS off
            };
            int offset = opts.Count * 5 + 1;
            foreach (var o in opts)
            {
                w.Byte(o.Key); w.Byte((byte)(offset >> 8)); w.Byte((byte)offset); w.Byte(0); w.Byte((byte)o.Value.Length);
                offset += o.Value.Length;
            }
            w.Byte(0xFF);
            foreach (var o in opts) w.Bytes(o.Value);
        }

        int Login(byte[] msg, TdsWriter w)
        {
            var r = new TdsReader(msg);
            if (msg.Length < 94) throw new SqlError(4002, "LOGIN7 record too short.");
            // User name and password are never read or checked, so any login succeeds, unlike SQL
            // Server, which authenticates the login.
            int requested = BitConverter.ToInt32(msg, 8);
            bool extension = (msg[27] & 0x10) != 0;
            string db = r.Ucs2At(BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70));
            // An unknown Initial Catalog is accepted here; statements then fail with SQLite's "unknown database".
            lock (engine.Gate) st.LoginDb = st.Db = string.IsNullOrEmpty(db) ? "master" : engine.CanonicalDbName(db);
            int size = requested == 0 ? 4096 : Math.Max(512, Math.Min(32767, requested));
            w.EnvChange(1, st.Db, "master");
            w.EnvChangeBytes(7, Values.Collation, Empty);
            w.EnvChange(2, "us_english", "");
            w.EnvChange(4, size.ToString(), "4096");
            const string prog = "Stand-in for SQL Server";
            w.Byte(0xAD); w.UShort(1 + 4 + 1 + 2 * prog.Length + 4);
            w.Byte(1); w.Bytes(new byte[] { 0x74, 0, 0, 4 }); w.BVarChar(prog); w.Bytes(new byte[] { 13, 0, 0x13, 0xA2 });
            if (extension) { w.Byte(0xAE); w.Byte(0xFF); }   // FEATUREEXTACK: no feature acknowledged
            w.Done(TdsWriter.DONE, 0, 0, 0);
            return size;
        }

        // ---- requests ----

        /// <summary>Reads ALL_HEADERS and checks its transaction descriptor against the session's transaction.</summary>
        long AllHeaders(TdsReader r)
        {
            int start = r.Pos, total = r.Int();
            long desc = 0;
            while (r.Pos < start + total)
            {
                int at = r.Pos, len = r.Int(); int type = r.UShort();
                if (type == 2) desc = r.Long();
                r.Pos = at + len;
            }
            r.Pos = start + total;
            return desc;
        }

        void CheckDescriptor(long desc)
        {
            if (desc != 0 && (st.Tran == null || st.Tran.Id != desc))
                throw new SqlError(3971, "The server failed to resume the transaction. Desc:" + desc.ToString("x16") + ".");
            if (st.Tran != null && st.Tran.Lost)
                throw new SqlError(3998, "The transaction was undone by the rollback of another connection's earlier transaction.");
        }

        void Batch(byte[] msg, TdsWriter w)
        {
            var r = new TdsReader(msg);
            long desc = AllHeaders(r);
            string sql = r.Ucs2(r.Remaining / 2);
            Execute(sql, new Dictionary<string, object>(), desc, false, w);
        }

        void Rpc(byte[] msg, TdsWriter w)
        {
            var r = new TdsReader(msg);
            long desc = AllHeaders(r);
            int nameLen = r.UShort();
            string proc = nameLen == 0xFFFF ? null : r.Ucs2(nameLen);
            int procId = proc == null ? r.UShort() : 0;
            r.UShort();   // option flags (incl. no-metadata); nothing cached here
            var ps = new List<KeyValuePair<string, object>>();
            while (r.Remaining > 0 && r.Byte() is byte lenOrSep && lenOrSep != 0xFF && lenOrSep != 0x80 && lenOrSep != 0xFE)
            {
                string name = r.Ucs2(lenOrSep);
                r.Byte();   // status flags (output parameters are not returned)
                ps.Add(new KeyValuePair<string, object>(name, Values.ReadParam(r)));
            }
            string bare = (proc ?? "").Replace("[", "").Replace("]", "");
            // Only sp_executesql, given by name or as procedure id 10, is run. Any other procedure
            // gets error 2812, where SQL Server would run a stored procedure that exists.
            if (procId != 10 && !bare.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) && !bare.EndsWith(".sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                w.Error(2812, 16, "Could not find stored procedure '" + (proc ?? "#" + procId) + "'.", ServerName);
                w.Done(TdsWriter.DONEPROC, TdsWriter.ERROR, 0, 0);
                return;
            }
            if (ps.Count == 0 || !(ps[0].Value is string sql)) throw new SqlError(214, "Procedure expects parameter '@statement' of type 'ntext/nchar/nvarchar'.");
            var declared = ps.Count > 1 && ps[1].Value is string decl ? Regex.Matches(decl, @"@\w+").Cast<Match>().Select(m => m.Value).ToList() : new List<string>();
            var prms = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            for (int i = 2; i < ps.Count; i++)
            {
                string name = ps[i].Key.Length > 0 ? ps[i].Key : i - 2 < declared.Count ? declared[i - 2] : "@" + (i - 1);
                prms[name.StartsWith("@") ? name : "@" + name] = ps[i].Value;
            }
            Execute(sql, prms, desc, true, w);
        }

        /// <summary>Runs the statements of a batch (or of sp_executesql) one after another under the engine's lock and
        /// writes a result set and a DONE per statement; the first error ends the batch.</summary>
        void Execute(string sql, Dictionary<string, object> prms, long desc, bool rpc, TdsWriter w)
        {
            var results = new List<StatementResult>();
            SqlError error = null;
            try
            {
                var statements = Lexer.Split(Lexer.Tokenize(sql));
                lock (engine.Gate)
                {
                    CheckDescriptor(desc);
                    foreach (var s in statements)
                    {
                        try { results.Add(engine.Run(st, s, prms)); }
                        catch (SqliteException e) { throw new SqlError(50000, CleanMessage(e.Message)); }
                        catch (Exception e) when (!(e is SqlError)) { throw new SqlError(50000, e.GetType().Name + ": " + e.Message); }
                    }
                }
            }
            catch (SqlError e) { error = e; }
            byte done = rpc ? TdsWriter.DONEINPROC : TdsWriter.DONE;
            for (int i = 0; i < results.Count; i++)
            {
                var res = results[i];
                if (res.Names != null) WriteResultSet(w, res);
                bool last = !rpc && error == null && i == results.Count - 1;
                w.Done(done, (ushort)((last ? 0 : TdsWriter.MORE) | (res.HasCount ? TdsWriter.COUNT : 0)), res.CurCmd, res.Count);
            }
            if (error != null)
            {
                // Errors always carry class 16, and the batch stops at the first one. SQL Server
                // uses each error's own severity and goes on with the batch after many
                // statement-level errors.
                w.Error(error.Number, 16, error.Message, ServerName);
                w.Done(done, (ushort)(TdsWriter.ERROR | (rpc ? TdsWriter.MORE : 0)), 0, 0);
            }
            else if (results.Count == 0 && !rpc) w.Done(TdsWriter.DONE, 0, 0, 0);
            if (rpc)
            {
                w.Byte(0x79); w.Int(error == null ? 0 : -6);   // RETURNSTATUS
                w.Done(TdsWriter.DONEPROC, error == null ? (ushort)0 : TdsWriter.ERROR, 0, 0);
            }
        }

        static string CleanMessage(string m)
        {
            var lines = m.Replace("\r", "").Split('\n').Where(l => l.Trim().Length > 0 && l.Trim() != "SQLite error").ToList();
            return lines.Count == 0 ? m : string.Join(" ", lines);
        }

        static void WriteResultSet(TdsWriter w, StatementResult res)
        {
            int n = res.Types.Length;
            w.Byte(0x81); w.UShort(n);
            for (int i = 0; i < n; i++)
            {
                w.Int(0); w.UShort(0x0001);   // user type, flags: nullable
                Values.WriteTypeInfo(w, res.Types[i]);
                string name = res.Names[i] ?? "";
                w.BVarChar(name.Length > 128 ? name.Substring(0, 128) : name);
            }
            foreach (var row in res.Rows)
            {
                w.Byte(0xD1);
                for (int i = 0; i < n; i++) Values.WriteValue(w, res.Types[i], row[i]);
            }
        }

        /// <summary>Transaction-manager request: BEGIN=5, COMMIT=7, ROLLBACK=8, SAVE=9, with the ENVCHANGE SqlClient expects.</summary>
        void TransactionManager(byte[] msg, TdsWriter w)
        {
            var r = new TdsReader(msg);
            long desc = AllHeaders(r);
            int request = r.UShort();
            lock (engine.Gate)
            {
                long before = st.Tran?.Id ?? 0;
                try
                {
                    switch (request)
                    {
                        case 5:
                            r.Byte();   // isolation level: every read sees every write on the one connection
                            w.EnvChangeBytes(8, BitConverter.GetBytes(engine.Begin(st)), Empty);
                            break;
                        case 7: case 8:
                        {
                            string name = r.Remaining > 0 ? r.Ucs2(r.Byte()) : "";
                            bool beginNew = r.Remaining > 0 && (r.Byte() & 1) != 0;
                            if (request == 8 && name.Length > 0 && st.Tran != null) { engine.SavePoint(st, name, true); break; }
                            if (desc != 0 && st.Tran != null && st.Tran.Id != desc)
                                throw new SqlError(3971, "The server failed to resume the transaction. Desc:" + desc.ToString("x16") + ".");
                            engine.End(st, request == 7);
                            w.EnvChangeBytes(request == 7 ? (byte)9 : (byte)10, Empty, BitConverter.GetBytes(before));
                            if (beginNew) w.EnvChangeBytes(8, BitConverter.GetBytes(engine.Begin(st)), Empty);
                            break;
                        }
                        case 9: engine.SavePoint(st, r.Ucs2(r.Byte()), false); break;
                        default: throw new SqlError(4002, "The stand-in does not support transaction-manager request " + request + ".");
                    }
                }
                catch (SqlError e)
                {
                    if (before != 0 && st.Tran == null) w.EnvChangeBytes(10, Empty, BitConverter.GetBytes(before));
                    w.Error(e.Number, 16, e.Message, ServerName);
                    w.Done(TdsWriter.DONE, TdsWriter.ERROR, 0, 0);
                    return;
                }
                catch (SqliteException e)
                {
                    w.Error(50000, 16, CleanMessage(e.Message), ServerName);
                    w.Done(TdsWriter.DONE, TdsWriter.ERROR, 0, 0);
                    return;
                }
            }
            w.Done(TdsWriter.DONE, 0, 0, 0);
        }
    }
}
