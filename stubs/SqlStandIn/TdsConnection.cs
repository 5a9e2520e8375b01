// SQL Server stand-in for tests and the example: one client connection speaking TDS 7.x
// (PRELOGIN, LOGIN7, SQL batch, RPC sp_executesql, transaction-manager requests, attention),
// handing the T-SQL to its engine session and sending the results back. Not part of the product.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;

namespace SqlStandIn
{
    public sealed class TdsConnection
    {
        const byte PktBatch = 1, PktRpc = 3, PktAttention = 6, PktTransaction = 14, PktLogin = 16, PktPrelogin = 18;
        static long lastTransactionId;

        readonly TcpClient client;
        readonly Database db;
        Stream stream = Stream.Null;
        Session? session;
        int packetSize = 4096;
        byte[]? transactionId;   // descriptor of the open transaction, as sent in ENVCHANGE 8
        readonly HashSet<string> savePoints = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        readonly TdsWriter w = new TdsWriter();

        public TdsConnection(TcpClient client, Database db) { this.client = client; this.db = db; }

        public void Run()
        {
            try
            {
                using (client)
                {
                    client.NoDelay = true;
                    stream = client.GetStream();
                    while (Receive(out byte type, out byte status) is byte[] body)
                    {
                        try { Handle(type, status, body); }
                        catch (Exception e) when (e is not IOException)
                        {
                            Console.Error.WriteLine(e);
                            w.Truncate(0);
                            w.Error(50000, e.Message);
                            w.Done(TdsWriter.TokDone, TdsWriter.DoneError, 0, 0);
                        }
                        w.Send(stream, packetSize);
                    }
                }
            }
            catch (IOException) { }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
            finally { EndTransaction(); }
        }

        // Reads one message (all its packets); null when the client has gone.
        byte[]? Receive(out byte type, out byte status)
        {
            type = status = 0;
            var header = new byte[8];
            var body = new MemoryStream();
            for (bool first = true; ; first = false)
            {
                if (!ReadFully(header, 8)) return null;
                if (first) { type = header[0]; status = header[1]; }
                int len = (header[2] << 8 | header[3]) - 8;
                var data = new byte[Math.Max(0, len)];
                if (!ReadFully(data, data.Length)) return null;
                body.Write(data, 0, data.Length);
                if ((header[1] & 1) != 0) return body.ToArray();
            }
        }

        bool ReadFully(byte[] buf, int count)
        {
            for (int off = 0, n; off < count; off += n)
                if ((n = stream.Read(buf, off, count - off)) <= 0) return false;
            return true;
        }

        void Handle(byte type, byte status, byte[] body)
        {
            if ((status & 0x08) != 0 && type != PktAttention)
            {   // RESETCONNECTION: a pooled connection is reused; drop what the last user left open.
                // Only the open transaction is rolled back, and the same session is kept. SQL
                // Server's reset also drops temporary tables and restores SET options.
                EndTransaction();
                w.EnvChangeBytes(18, null, null);
            }
            switch (type)
            {
                case PktPrelogin: Prelogin(); break;
                case PktLogin: Login(body); break;
                case PktBatch:
                    {
                        var r = new TdsReader(body); r.SkipAllHeaders();
                        Execute(r.Unicode((body.Length - r.Pos) / 2), new List<BatchParameter>(), false);
                        break;
                    }
                case PktRpc: Rpc(new TdsReader(body)); break;
                case PktTransaction: Transaction(new TdsReader(body)); break;
                case PktAttention: w.Done(TdsWriter.TokDone, TdsWriter.DoneAttn, 0, 0); break;
                default: throw new NotSupportedException($"TDS message type {type} is not supported.");
            }
        }

        Session Session => session ?? throw new InvalidOperationException("Not logged in.");

        void Prelogin()
        {
            // Options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off), then the data.
            byte[] tokens = { 0, 1, 2, 3, 4 }; int[] lens = { 6, 1, 1, 0, 1 };
            int off = tokens.Length * 5 + 1;
            for (int i = 0; i < tokens.Length; i++)
            {
                w.U8(tokens[i]); w.U8(off >> 8); w.U8(off); w.U8(0); w.U8(lens[i]);
                off += lens[i];
            }
            w.U8(0xFF);
            w.Bytes(new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }); // version 15.0.2000
            // SQL Server can encrypt the connection, but this stub always answers that encryption
            // is not supported. A client that requires encryption therefore cannot connect.
            w.U8(2);                                          // ENCRYPT_NOT_SUP
            w.U8(0);                                          // instance ok
            w.U8(0);                                          // MARS off
        }

        void Login(byte[] body)
        {
            var r = new TdsReader(body, 4);
            uint version = (uint)r.I32();
            int requested = r.I32();
            if (requested >= 512) packetSize = Math.Min(requested, 32767);
            r.Pos = 68; int dbOff = r.U16(), dbLen = r.U16();
            r.Pos = dbOff;
            // The database name is not checked. SQL Server refuses a login to a database that does
            // not exist, while this stub reports whatever name was sent.
            string database = dbLen > 0 ? r.Unicode(dbLen) : "master";
            // The login name and password in LOGIN7 are never read here, so any credentials are
            // accepted, unlike SQL Server.
            session = db.OpenSession();
            w.EnvChange(1, database, "master");
            w.EnvChangeBytes(7, TdsWriter.Collation, null);
            w.EnvChange(2, "us_english", "");
            w.EnvChange(4, packetSize.ToString(), "4096");
            w.LoginAck(version >= 0x70000000 ? version : 0x74000004);
            w.Done(TdsWriter.TokDone, 0, 0, 0);
        }

        // Runs a batch (or sp_executesql's statement) and writes its answer; errors become ERROR tokens.
        void Execute(string sql, IList<BatchParameter> parameters, bool rpc)
        {
            var items = new List<BatchItem>();
            Exception? error = null;
            try { Session.Execute(sql, parameters, items); }
            catch (Exception e) { error = e; }
            byte done = rpc ? TdsWriter.TokDoneInProc : TdsWriter.TokDone;
            for (int i = 0; i < items.Count; i++)
            {
                bool more = rpc || error != null || i < items.Count - 1;
                long start = w.Position;
                try
                {
                    if (items[i] is ResultSet rs)
                    {
                        w.ResultSet(rs);
                        w.Done(done, (more ? TdsWriter.DoneMore : 0) | TdsWriter.DoneCount, 0xC1, rs.Rows.Count);
                    }
                    else if (items[i] is StatementDone sd)
                        w.Done(done, (more ? TdsWriter.DoneMore : 0) | (sd.RowCount.HasValue ? TdsWriter.DoneCount : 0),
                            sd.RowCount.HasValue ? 0xC3 : 0, sd.RowCount ?? 0);
                }
                catch (Exception e) { w.Truncate(start); error = e; break; }
            }
            if (error != null)
            {
                if (error is not SqlErrorException) Console.Error.WriteLine(error);
                w.Error(error is SqlErrorException se ? se.Number : 50000, error.Message);
                if (!rpc) w.Done(TdsWriter.TokDone, TdsWriter.DoneError, 0, 0);
            }
            else if (!rpc && items.Count == 0) w.Done(TdsWriter.TokDone, 0, 0, 0);
            if (rpc)
            {
                if (error == null) w.ReturnStatus(0);
                w.Done(TdsWriter.TokDoneProc, error != null ? TdsWriter.DoneError : 0, 0xE0, 0);
            }
        }

        void Rpc(TdsReader r)
        {
            r.SkipAllHeaders();
            int nameLen = r.U16();
            string proc = nameLen == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "#") : r.Unicode(nameLen);
            r.U16(); // option flags
            var names = new List<string>(); var values = new List<object?>();
            while (r.More && r.Peek != 0x80 && r.Peek != 0xFF && r.Peek != 0xFE)
            {
                // The status flags are skipped, so output parameters get no RETURNVALUE token
                // back. SQL Server returns their values.
                names.Add(r.BVarChar()); r.U8(); // status flags
                values.Add(r.TypedValue());
            }
            string bare = proc.Substring(proc.LastIndexOf('.') + 1).Trim('[', ']');
            // Only sp_executesql runs here. SQL Server also executes other procedures and special
            // procedure ids such as sp_prepexec, and it reports an unknown procedure as error 2812
            // rather than the 50000 this exception yields.
            if (!bare.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                throw new NotSupportedException($"Could not find stored procedure '{proc}'.");
            var declared = DeclaredNames(values.Count > 1 ? values[1] as string : null);
            var ps = new List<BatchParameter>();
            for (int i = 2; i < values.Count; i++)
            {
                string n = names[i].Length > 0 ? names[i] : i - 2 < declared.Count ? declared[i - 2] : "";
                ps.Add(new BatchParameter { Name = n.StartsWith("@") ? n : "@" + n, Value = values[i] });
            }
            Execute(values.Count > 0 ? values[0] as string ?? "" : "", ps, true);
        }

        // Parameter names in an sp_executesql declaration such as "@a int, @b decimal(18,2)".
        static List<string> DeclaredNames(string? decl)
        {
            var names = new List<string>();
            if (string.IsNullOrWhiteSpace(decl)) return names;
            int depth = 0, start = 0;
            for (int i = 0; i <= decl.Length; i++)
            {
                char c = i < decl.Length ? decl[i] : ',';
                if (c == '(') depth++;
                else if (c == ')') depth--;
                else if (c == ',' && depth == 0)
                {
                    var part = decl.Substring(start, i - start).Trim();
                    int sp = part.IndexOfAny(new[] { ' ', '\t', '\r', '\n' });
                    names.Add(sp < 0 ? part : part.Substring(0, sp));
                    start = i + 1;
                }
            }
            return names;
        }

        // Transaction-manager request: begin (isolation level, name), commit, rollback, save.
        void Transaction(TdsReader r)
        {
            r.SkipAllHeaders();
            int request = r.U16();
            switch (request)
            {
                case 5: { int level = r.U8(); Begin(Name(r), level); break; }
                case 7:
                case 8:
                    {
                        string name = Name(r);
                        bool beginAgain = r.More && (r.U8() & 1) != 0;
                        if (!Session.InTransaction)
                            throw new SqlErrorException(request == 7 ? 3902 : 3903, $"The {(request == 7 ? "COMMIT" : "ROLLBACK")} TRANSACTION request has no corresponding BEGIN TRANSACTION.");
                        if (request == 8 && savePoints.Contains(name))
                            throw new SqlErrorException(50000, "Rolling back to a save point is not supported.");
                        if (request == 7) Session.Commit(); else Session.Rollback();
                        w.EnvChangeBytes(request == 7 ? 9 : 10, null, transactionId);
                        transactionId = null; savePoints.Clear();
                        if (beginAgain) { int level = r.U8(); Begin(r.More ? Name(r) : name, level); }
                        break;
                    }
                case 9: savePoints.Add(Name(r)); break; // accepted; rolling back to one is not supported
                default: throw new NotSupportedException($"Transaction request {request} is not supported.");
            }
            w.Done(TdsWriter.TokDone, 0, 0, 0);
        }

        // The name is B_VARCHAR with its length in bytes as the client sends it.
        static string Name(TdsReader r) => r.Unicode(r.U8() / 2);

        // Isolation level 5 is snapshot.
        void Begin(string name, int level)
        {
            // Only a snapshot flag is passed on, so every other isolation level is treated alike
            // here. SQL Server applies each level, such as serializable.
            Session.Begin(name, level == 5);
            transactionId = BitConverter.GetBytes(System.Threading.Interlocked.Increment(ref lastTransactionId));
            w.EnvChangeBytes(8, transactionId, null);
        }

        void EndTransaction()
        {
            try { if (session != null && session.InTransaction) session.Rollback(); }
            catch (Exception e) { Console.Error.WriteLine(e); }
            transactionId = null;
            savePoints.Clear();
        }
    }
}
