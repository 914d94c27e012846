// Stands in for one Microsoft SQL Server connection (session): login, current database, SQL batches,
// sp_executesql calls, transactions, and the server-level commands the parts send (USE, @@spid,
// sp_who, sp_databases, sp_helpfile, KILL, sp_detach_db, sp_attach_db, CREATE DATABASE). Everything
// run inside a database goes to SqlCore over that database's SQLite file.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Mono.Data.Sqlite;
using SqlCore;

namespace SqlServer
{
    sealed class Session
    {
        const RegexOptions Opt = RegexOptions.IgnoreCase | RegexOptions.Singleline;
        const string Name = @"(?<db>\[(?:[^\]]|\]\])+\]|""[^""]+""|[^\s;\[\]""]+)";
        static readonly Regex UseRx = new Regex(@"^\s*use\s+" + Name + @"\s*;?", Opt);
        static readonly Regex SpidRx = new Regex(@"^\s*select\s+@@spid\s*;?\s*$", Opt);
        static readonly Regex ProcRx = new Regex(@"^\s*(?:exec(?:ute)?\s+)?(?:master\.)?(?:dbo\.|\.)?(?<proc>sp_who|sp_databases|sp_helpfile|sp_detach_db|sp_attach_db)\b(?<args>.*?);?\s*$", Opt);
        static readonly Regex KillRx = new Regex(@"^\s*kill\s+(?<spid>\d+)\s*;?\s*$", Opt);
        static readonly Regex CreateRx = new Regex(@"^\s*create\s+database\s+" + Name + @"\s*;?\s*$", Opt);
        static readonly Regex ArgRx = new Regex(@"(?:@(?<key>\w+)\s*=\s*)?N?'(?<value>(?:[^']|'')*)'", Opt);

        /// <summary>SQLSERVER_TRACE=1 writes every batch to the standard error (errors are always written).</summary>
        static readonly bool Trace = Environment.GetEnvironmentVariable("SQLSERVER_TRACE") == "1";

        readonly Server server;
        readonly TcpClient client;
        TdsStream tds;
        Thread thread;
        SqliteConnection connection;
        TSqlBatch batch;
        string loginDatabase;
        bool inTransaction;
        long transactionId;

        public readonly int Spid;
        public string Login = "", Host = "";
        public volatile string Database;

        public Session(Server server, TcpClient client, int spid)
        {
            this.server = server;
            this.client = client;
            Spid = spid;
        }

        public void Start()
        {
            thread = new Thread(Run) { IsBackground = true };
            thread.Start();
        }

        /// <summary>Ends the session at once (KILL): it leaves the session list and its socket closes.</summary>
        public void Kill()
        {
            server.Remove(this);
            try { client.Close(); } catch (Exception) { }
            if (Thread.CurrentThread != thread) thread.Join(2000);
        }

        void Run()
        {
            try
            {
                tds = new TdsStream(client.GetStream()) { Spid = Spid };
                TdsMessage m = tds.Read();
                if (m != null && m.Type == TdsStream.PreLogin)
                {
                    tds.Write(TdsStream.Reply, PreLoginReply());
                    m = tds.Read();
                }
                if (m == null || m.Type != TdsStream.Login7 || !DoLogin(m.Data)) return;
                while ((m = tds.Read()) != null) Handle(m);
            }
            catch (Exception e)
            {
                if (server.Remove(this)) Console.Error.WriteLine("session " + Spid + ": " + e);
            }
            finally
            {
                server.Remove(this);
                CloseDatabase();
                try { client.Close(); } catch (Exception) { }
            }
        }

        /// <summary>Version 11.0, encryption not supported (2), instance accepted, no MARS.</summary>
        static byte[] PreLoginReply()
        {
            byte[] values = { 11, 0, 0x0C, 0x38, 0, 0, 2, 0, 0 };
            int[] lengths = { 6, 1, 1, 1 };
            var b = new List<byte>();
            int offset = lengths.Length * 5 + 1;
            for (int i = 0; i < lengths.Length; i++)
            {
                b.AddRange(new[] { (byte)i, (byte)(offset >> 8), (byte)offset, (byte)0, (byte)lengths[i] });
                offset += lengths[i];
            }
            b.Add(0xFF);
            b.AddRange(values);
            return b.ToArray();
        }

        static string LoginField(byte[] data, int at)
        {
            return Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, at), 2 * BitConverter.ToUInt16(data, at + 2));
        }

        /// <summary>LOGIN7: any user and password are accepted; the Initial Catalog must be attached.</summary>
        bool DoLogin(byte[] data)
        {
            int packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(data, 8)));
            Host = LoginField(data, 36);
            Login = LoginField(data, 40);
            if (Login.Length == 0) Login = Environment.UserName;
            string name = LoginField(data, 68);
            if (name.Length == 0) name = "master";
            var w = new TdsWriter();
            string[] entry = server.Find(name);
            if (entry == null)
            {
                Console.Error.WriteLine(Spid + "! login to missing database " + name);
                w.Message(true, 4060, 11, "Cannot open database \"" + name + "\" requested by the login. The login failed.");
                w.Message(true, 18456, 14, "Login failed for user '" + Login + "'.");
                w.Done(TdsWriter.DoneToken, TdsWriter.DoneError, 0, 0);
                tds.Write(TdsStream.Reply, w.ToArray());
                return false;
            }
            OpenDatabase(entry);
            loginDatabase = Database;
            w.EnvChange(1, Database, "master");
            w.Message(false, 5701, 0, "Changed database context to '" + Database + "'.");
            w.EnvChange(7, TdsWriter.Collation, new byte[0]);
            w.EnvChange(2, "us_english", "");
            w.EnvChange(4, packetSize.ToString(), "4096");
            w.LoginAck();
            w.Done(TdsWriter.DoneToken, 0, 0, 0);
            tds.Write(TdsStream.Reply, w.ToArray());
            tds.PacketSize = packetSize;
            return true;
        }

        void OpenDatabase(string[] entry)
        {
            CloseDatabase();
            connection = new SqliteConnection("Data Source=" + Server.DataFile(entry) + ";Version=3");
            connection.Open();
            batch = new TSqlBatch(connection);
            batch.GlobalVariables["@@SPID"] = (short)Spid;
            batch.OtherStatement = sql =>
            {
                TSqlResult own = ServerCommand(sql);
                if (own == null) throw new TSqlException("Statement not supported: " + sql);
                return new[] { own };
            };
            Database = entry[0];
        }

        void CloseDatabase()
        {
            if (connection != null) connection.Dispose();
            connection = null;
        }

        void Handle(TdsMessage m)
        {
            // A connection taken again from SqlClient's pool asks for a reset: back to the login database.
            if ((m.Status & 0x18) != 0)
            {
                // Both reset flags roll back an open transaction here, while SQL Server keeps the
                // transaction open when only the reset-skip-transaction flag (0x10) is set.
                EndTransaction("ROLLBACK");
                string[] entry = server.Find(loginDatabase);
                if (entry != null) OpenDatabase(entry);
            }
            var r = new TdsReader(m.Data);
            switch (m.Type)
            {
                case TdsStream.Batch:
                    {
                        r.SkipAllHeaders();
                        var reply = new Reply(false);
                        Execute(r.Unicode((m.Data.Length - r.Pos) / 2), null, reply);
                        tds.Write(TdsStream.Reply, reply.W.ToArray());
                        break;
                    }
                case TdsStream.Rpc:
                    tds.Write(TdsStream.Reply, Rpc(r));
                    break;
                case TdsStream.TransactionManager:
                    tds.Write(TdsStream.Reply, Transaction(r));
                    break;
                // An attention is only acknowledged and cancels nothing, because each request has
                // already run to its end before the next message is read; SQL Server stops the
                // running request.
                case TdsStream.Attention:
                    {
                        var w = new TdsWriter();
                        w.Done(TdsWriter.DoneToken, TdsWriter.DoneAttention, 0, 0);
                        tds.Write(TdsStream.Reply, w.ToArray());
                        break;
                    }
                default:
                    {
                        var reply = new Reply(false);
                        reply.End(new SqlError(50000, "Request type " + m.Type + " is not supported."));
                        tds.Write(TdsStream.Reply, reply.W.ToArray());
                        break;
                    }
            }
        }

        /// <summary>An RPC request: sp_executesql with its statement and typed parameters.</summary>
        byte[] Rpc(TdsReader r)
        {
            var reply = new Reply(true);
            r.SkipAllHeaders();
            int nameLength = r.UShort();
            // Only sp_executesql, named or given as procedure id 10, is accepted; SQL Server runs
            // any stored procedure sent this way.
            string proc = nameLength == 0xFFFF ? (r.UShort() == 10 ? "sp_executesql" : "") : r.Unicode(nameLength);
            r.UShort();
            var values = new List<KeyValuePair<string, object>>();
            try
            {
                while (!r.AtEnd)
                {
                    string name = r.BVarChar();
                    // The parameter's status flags are read and ignored, so output parameters
                    // never get a RETURNVALUE token back, unlike SQL Server.
                    r.Byte();
                    values.Add(new KeyValuePair<string, object>(name, r.Value()));
                }
            }
            catch (NotSupportedException e)
            {
                reply.End(new SqlError(50000, e.Message));
                return reply.W.ToArray();
            }
            if (!proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || values.Count == 0)
            {
                reply.End(new SqlError(2812, "Could not find stored procedure '" + proc + "'."));
                return reply.W.ToArray();
            }
            var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            // The first value is the statement and the second the parameter declaration, which is
            // skipped: values keep the types they were sent with instead of being converted to the
            // declared types as SQL Server does.
            foreach (var p in values.Skip(2)) parameters[p.Key] = p.Value;
            Execute(Convert.ToString(values[0].Value), parameters, reply);
            return reply.W.ToArray();
        }

        /// <summary>Transaction manager requests of SqlTransaction: begin (5), commit (7), rollback (8), save (9).</summary>
        byte[] Transaction(TdsReader r)
        {
            var reply = new Reply(false);
            r.SkipAllHeaders();
            int request = r.UShort();
            try
            {
                if (request == 5)
                {
                    // The isolation level and transaction name that follow the request type are
                    // not read, so a begin request always opens a plain SQLite transaction; SQL
                    // Server applies the requested isolation level.
                    BeginTransaction(reply);
                }
                else if (request == 7 || request == 8)
                {
                    r.BVarChar();
                    byte flags = r.Byte();
                    if (!inTransaction) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
                    EndTransaction(request == 7 ? "COMMIT" : "ROLLBACK");
                    reply.W.EnvChange((byte)(request == 7 ? 9 : 10), new byte[0], BitConverter.GetBytes(transactionId));
                    if ((flags & 1) != 0) BeginTransaction(reply);
                }
                else if (request != 9)
                {
                    // A save request (9) never reaches this throw and is answered with success
                    // though no savepoint is set, whereas SQL Server creates one.
                    throw new SqlError(50000, "Transaction request " + request + " is not supported.");
                }
                reply.End(null);
            }
            catch (Exception e)
            {
                reply.End(e);
            }
            return reply.W.ToArray();
        }

        void BeginTransaction(Reply reply)
        {
            using (var cmd = new SqliteCommand("BEGIN", connection)) cmd.ExecuteNonQuery();
            inTransaction = true;
            reply.W.EnvChange(8, BitConverter.GetBytes(++transactionId), new byte[0]);
        }

        void EndTransaction(string sql)
        {
            if (!inTransaction) return;
            inTransaction = false;
            try
            {
                using (var cmd = new SqliteCommand(sql, connection)) cmd.ExecuteNonQuery();
            }
            catch (SqliteException)
            {
                // SQLite has already ended the transaction (after an error inside it).
            }
        }

        /// <summary>
        /// Runs a batch: leading USE statements and a whole-batch server command here, the rest in the
        /// current database through SqlCore (which hands server commands inside it back to ServerCommand).
        /// An error ends the batch with an ERROR token.
        /// </summary>
        void Execute(string sql, IDictionary<string, object> parameters, Reply reply)
        {
            if (Trace) Console.Error.WriteLine(Spid + "> " + sql + (parameters == null ? "" : " -- " + string.Join(", ", parameters.Select(p => p.Key + "=" + p.Value))));
            string text = sql;
            try
            {
                Match m;
                // Only USE statements at the start of a batch are handled; a USE after another
                // statement goes to SqlCore and fails as not supported, where SQL Server accepts
                // USE anywhere in a batch.
                while ((m = UseRx.Match(sql)).Success)
                {
                    Use(Unquote(m.Groups["db"].Value), reply);
                    sql = sql.Substring(m.Length);
                }
                TSqlResult own = sql.Trim().Length == 0 ? null : ServerCommand(sql);
                if (own != null)
                    reply.Result(own.Table, own.RecordsAffected);
                else if (sql.Trim().Length > 0)
                    foreach (TSqlResult result in batch.Execute(sql, parameters ?? new Dictionary<string, object>()))
                        reply.Result(result.Table, result.RecordsAffected);
                reply.End(null);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(Spid + "! " + e.Message + (Trace ? "" : " <- " + text));
                reply.End(e);
            }
        }

        /// <summary>The result of a server-level statement other than USE; null when the text is none.</summary>
        TSqlResult ServerCommand(string sql)
        {
            Match m;
            if (SpidRx.IsMatch(sql))
                return new TSqlResult { Table = Table(new[] { "Column1" }, new object[] { (short)Spid }) };
            if ((m = KillRx.Match(sql)).Success)
                Kill(int.Parse(m.Groups["spid"].Value));
            else if ((m = CreateRx.Match(sql)).Success)
                server.Create(Unquote(m.Groups["db"].Value));
            else if ((m = ProcRx.Match(sql)).Success)
                return Procedure(m.Groups["proc"].Value.ToLowerInvariant(), m.Groups["args"].Value);
            else
                return null;
            return new TSqlResult();
        }

        static string Unquote(string name)
        {
            if (name.StartsWith("[")) return name.Substring(1, name.Length - 2).Replace("]]", "]");
            return name.Trim('"');
        }

        void Use(string name, Reply reply)
        {
            string[] entry = server.Find(name);
            if (entry == null) throw new SqlError(911, "Database '" + name + "' does not exist. Make sure that the name is entered correctly.");
            string old = Database;
            OpenDatabase(entry);
            reply.Flush();
            reply.W.EnvChange(1, Database, old);
            reply.W.Message(false, 5701, 0, "Changed database context to '" + Database + "'.");
            reply.Statement(0, -1);
        }

        void Kill(int spid)
        {
            if (spid == Spid) throw new SqlError(6104, "Cannot use KILL to kill your own process.");
            Session target = server.FindSession(spid);
            if (target == null) throw new SqlError(6106, "Process ID " + spid + " is not an active process ID.");
            target.Kill();
        }

        TSqlResult Procedure(string proc, string args)
        {
            var named = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var positional = new List<string>();
            foreach (Match a in ArgRx.Matches(args))
            {
                string value = a.Groups["value"].Value.Replace("''", "'");
                if (a.Groups["key"].Success) named[a.Groups["key"].Value] = value;
                else positional.Add(value);
            }
            string dbname;
            if (!named.TryGetValue("dbname", out dbname)) dbname = positional.FirstOrDefault();
            switch (proc)
            {
                case "sp_who":
                    {
                        var rows = new List<object[]>();
                        // Only client sessions are listed, with fixed status, blk and cmd values,
                        // whereas SQL Server's sp_who also lists its system sessions and reports
                        // their real state.
                        foreach (Session s in server.Sessions().OrderBy(s => s.Spid))
                            rows.Add(new object[] { (short)s.Spid, (short)0, s == this ? "runnable" : "sleeping", s.Login, s.Host, "0    ",
                                s.Database, s == this ? "SELECT" : "AWAITING COMMAND", 0 });
                        return Result(Table(new[] { "spid", "ecid", "status", "loginame", "hostname", "blk", "dbname", "cmd", "request_id" }, rows.ToArray()));
                    }
                case "sp_databases":
                    {
                        var rows = server.Catalog().OrderBy(e => e[0], StringComparer.OrdinalIgnoreCase)
                            .Select(e => new object[] { e[0], (int)e.Skip(1).Sum(f => Kilobytes(f)), DBNull.Value });
                        return Result(Table(new[] { "DATABASE_NAME", "DATABASE_SIZE", "REMARKS" }, rows.ToArray()));
                    }
                case "sp_helpfile":
                    {
                        string[] entry = server.Find(Database);
                        var rows = new List<object[]>();
                        for (int i = 1; entry != null && i < entry.Length; i++)
                        {
                            bool log = entry[i].EndsWith(".ldf", StringComparison.OrdinalIgnoreCase);
                            // maxsize and growth are fixed strings here, where SQL Server reports
                            // each file's actual settings.
                            rows.Add(new object[] { entry[0] + (log ? "_log" : ""), (short)i, entry[i], log ? (object)DBNull.Value : "PRIMARY",
                                Kilobytes(entry[i]) + " KB", "Unlimited", "10%", log ? "log only" : "data only" });
                        }
                        return Result(Table(new[] { "name", "fileid", "filename", "filegroup", "size", "maxsize", "growth", "usage" }, rows.ToArray()));
                    }
                case "sp_detach_db":
                    if (dbname == null) throw new SqlError(201, "Procedure or function 'sp_detach_db' expects parameter '@dbname', which was not supplied.");
                    server.Detach(dbname, this);
                    return new TSqlResult();
                default:
                    {
                        if (dbname == null) throw new SqlError(201, "Procedure or function 'sp_attach_db' expects parameter '@dbname', which was not supplied.");
                        var files = named.Where(p => p.Key.StartsWith("filename", StringComparison.OrdinalIgnoreCase))
                            .OrderBy(p => int.Parse("0" + p.Key.Substring(8))).Select(p => p.Value).Concat(positional.Skip(1)).ToList();
                        if (files.Count == 0) throw new SqlError(201, "Procedure or function 'sp_attach_db' expects parameter '@filename1', which was not supplied.");
                        server.Attach(dbname, files);
                        return new TSqlResult();
                    }
            }
        }

        static TSqlResult Result(DataTable table) { return new TSqlResult { Table = table }; }

        static long Kilobytes(string file)
        {
            return File.Exists(file) ? (new FileInfo(file).Length + 1023) / 1024 : 0;
        }

        /// <summary>A result table whose column types are those of the first non-null values (string when none).</summary>
        static DataTable Table(string[] columns, params object[][] rows)
        {
            var t = new DataTable();
            for (int i = 0; i < columns.Length; i++)
            {
                object sample = rows.Select(r => r[i]).FirstOrDefault(v => v != DBNull.Value);
                t.Columns.Add(columns[i], sample == null ? typeof(string) : sample.GetType());
            }
            foreach (object[] row in rows) t.Rows.Add(row);
            return t;
        }

        /// <summary>
        /// Collects one reply's tokens. Each statement's DONE (DONEINPROC inside an RPC) is written when the
        /// next one starts, so that all but the last carry DONE_MORE.
        /// </summary>
        sealed class Reply
        {
            public readonly TdsWriter W = new TdsWriter();
            readonly bool rpc;
            bool pending;
            ushort status, command;
            long count;

            public Reply(bool rpc) { this.rpc = rpc; }

            public void Flush()
            {
                if (pending) W.Done(rpc ? TdsWriter.DoneInProc : TdsWriter.DoneToken, (ushort)(status | TdsWriter.DoneMore), command, count);
                pending = false;
            }

            public void Statement(ushort curCmd, long rows)
            {
                Flush();
                pending = true;
                status = rows >= 0 ? TdsWriter.DoneCount : (ushort)0;
                command = curCmd;
                count = Math.Max(rows, 0);
            }

            public void Result(DataTable table, int recordsAffected = -1)
            {
                Flush();
                if (table == null) { Statement(0xC3, recordsAffected); return; }
                W.Table(table);
                Statement(0xC1, table.Rows.Count);
            }

            public void End(Exception error)
            {
                if (error != null)
                {
                    Flush();
                    int number = error is SqlError ? ((SqlError)error).Number : 50000;
                    W.Message(true, number, 16, error.Message);
                    if (!(error is SqlError) && !(error is TSqlException)) Console.Error.WriteLine(error);
                }
                if (rpc)
                {
                    Flush();
                    W.ReturnStatus(error == null ? 0 : -6);
                    W.Done(TdsWriter.DoneProc, error == null ? (ushort)0 : TdsWriter.DoneError, 0xE0, 0);
                }
                else if (pending && error == null)
                {
                    W.Done(TdsWriter.DoneToken, status, command, count);
                    pending = false;
                }
                else
                {
                    W.Done(TdsWriter.DoneToken, error == null ? (ushort)0 : TdsWriter.DoneError, 0, 0);
                }
            }
        }
    }
}
