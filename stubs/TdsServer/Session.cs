// One client connection: TDS requests in, PostgreSQL statements out.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using Npgsql;
using NpgsqlTypes;

namespace TdsServer
{
    class TdsError : Exception
    {
        public int Number;
        public TdsError(int number, string msg) : base(msg) { Number = number; }
    }

    class Session
    {
        readonly TcpClient client;
        readonly int spid;
        Stream net;
        NpgsqlConnection pg;
        NpgsqlTransaction tx;
        long txCounter;
        byte[] txDescriptor = new byte[8];
        int packetSize = 4096;
        string database = "esfa";
        bool noBrowseTable, fmtOnly, noCount;
        readonly Dictionary<uint, TableMeta> tableCache = new Dictionary<uint, TableMeta>();

        class TableMeta
        {
            public string Name;
            public Dictionary<int, (string name, bool notNull, bool ident)> Cols = new Dictionary<int, (string, bool, bool)>();
            public HashSet<int> Key = new HashSet<int>();
        }

        public Session(TcpClient c, int id) { client = c; spid = id; }

        void Log(string s) => Program.Log($"[{spid}] {s}");

        public void Run()
        {
            try
            {
                client.NoDelay = true;
                net = client.GetStream();
                var reader = new PacketReader(net);
                while (true)
                {
                    var msg = reader.ReadMessage(out byte type);
                    if (msg == null) break;
                    var w = new TokenWriter();
                    if (reader.Reset) ResetSession(w);
                    switch (type)
                    {
                        case PacketType.PreLogin: SendRaw(PreLoginResponse()); continue;
                        case PacketType.Login7: Login(msg, w); break;
                        case PacketType.SqlBatch: Batch(msg, w); break;
                        case PacketType.Rpc: Rpc(msg, w); break;
                        case PacketType.TransMgr: TransMgr(msg, w); break;
                        case PacketType.Attention: w.Done(Tok.Done, TokenWriter.DoneAttn, 0, 0); w.Finish(); break;
                        default:
                            Log($"unsupported packet type 0x{type:X2}");
                            w.Error(50000, 16, $"Unsupported TDS packet type 0x{type:X2}");
                            w.Done(Tok.Done, TokenWriter.DoneError, 0, 0); w.Finish();
                            break;
                    }
                    TokenWriter.Send(net, PacketType.Reply, w.Ms.ToArray(), packetSize, spid);
                }
            }
            catch (IOException) { }
            catch (Exception e) { Log("session error: " + e); }
            finally
            {
                try { tx?.Dispose(); pg?.Dispose(); } catch { }
                client.Close();
            }
        }

        void ResetSession(TokenWriter w)
        {
            Log("reset connection");
            if (tx != null) { try { tx.Rollback(); } catch { } tx.Dispose(); tx = null; }
            noBrowseTable = fmtOnly = noCount = false;
            try { Exec("RESET DateStyle"); } catch { }
            // sp_reset_connection acknowledgement
            w.LenToken(Tok.EnvChange, x => { x.U8(18); x.U8(0); x.U8(0); });
        }

        void SendRaw(byte[] payload) => TokenWriter.Send(net, PacketType.Reply, payload, packetSize, spid);

        // ------------------------------------------------------------ PRELOGIN / LOGIN7

        static byte[] PreLoginResponse()
        {
            // options: VERSION(6) ENCRYPTION(1)=NOT_SUP INSTOPT(1) THREADID(0) MARS(1)
            var opts = new (byte id, byte[] data)[]
            {
                (0x00, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }),
                (0x01, new byte[] { 0x02 }),
                (0x02, new byte[] { 0x00 }),
                (0x03, new byte[0]),
                (0x04, new byte[] { 0x00 }),
            };
            var ms = new MemoryStream();
            int off = opts.Length * 5 + 1;
            foreach (var o in opts)
            {
                ms.WriteByte(o.id); ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off);
                ms.WriteByte((byte)(o.data.Length >> 8)); ms.WriteByte((byte)o.data.Length);
                off += o.data.Length;
            }
            ms.WriteByte(0xFF);
            foreach (var o in opts) ms.Write(o.data, 0, o.data.Length);
            return ms.ToArray();
        }

        void Login(byte[] msg, TokenWriter w)
        {
            var r = new BufReader(msg);
            int reqPacket = BitConverter.ToInt32(msg, 8);
            string Field(int at) { int o = BitConverter.ToUInt16(msg, at), n = BitConverter.ToUInt16(msg, at + 2); return Encoding.Unicode.GetString(msg, o, n * 2); }
            // The password field is never read, so every login succeeds once PostgreSQL connects,
            // unlike SQL Server, which checks the credentials and answers a bad login with error
            // 18456.
            string user = Field(40), app = Field(48), db = Field(68);
            if (!string.IsNullOrEmpty(db)) database = db;
            if (reqPacket >= 512 && reqPacket <= 32767) packetSize = reqPacket;
            try
            {
                pg = new NpgsqlConnection(Program.PgConn);
                pg.Open();
            }
            catch (Exception e)
            {
                Log("PostgreSQL connect failed: " + e.Message);
                w.Error(18456, 14, "Login failed: PostgreSQL is not reachable: " + e.Message);
                w.Done(Tok.Done, TokenWriter.DoneError, 0, 0); w.Finish();
                return;
            }
            Log($"login user={user} app={app} db={db} packet={packetSize}");
            w.EnvChangeStr(1, database, "master");
            w.EnvChange(7, Encoder.Collation, new byte[0]);
            w.EnvChangeStr(2, "us_english", "");
            w.LenToken(Tok.LoginAck, x =>
            {
                x.U8(1); x.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
                x.BVarChar("Microsoft SQL Server"); x.Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
            });
            w.EnvChangeStr(4, packetSize.ToString(), "4096");
            w.Done(Tok.Done, 0, 0, 0);
            w.Finish();
        }

        // ------------------------------------------------------------ requests

        static void SkipAllHeaders(BufReader r)
        {
            if (r.B.Length < 4) return;
            uint total = BitConverter.ToUInt32(r.B, 0);
            if (total >= 4 && total <= r.B.Length) r.Pos = (int)total;
        }

        void Batch(byte[] msg, TokenWriter w)
        {
            var r = new BufReader(msg); SkipAllHeaders(r);
            string sql = Encoding.Unicode.GetString(msg, r.Pos, msg.Length - r.Pos);
            Log("batch: " + Short(sql));
            RunSql(sql, null, w, false);
            w.Finish(Tok.Done);
        }

        static string Short(string s) { s = s.Replace("\r", " ").Replace("\n", " "); return s.Length > 2000 ? s.Substring(0, 2000) + "..." : s; }

        class Param { public string Name; public object Value; public byte Type; }

        void Rpc(byte[] msg, TokenWriter w)
        {
            var r = new BufReader(msg); SkipAllHeaders(r);
            while (r.More)
            {
                string proc;
                int nameLen = r.U16();
                if (nameLen == 0xFFFF)
                {
                    int id = r.U16();
                    proc = id switch { 10 => "sp_executesql", 11 => "sp_prepare", 12 => "sp_execute", 13 => "sp_prepexec", 15 => "sp_unprepare", _ => "proc#" + id };
                }
                else proc = r.UStr(nameLen);
                r.U16(); // option flags
                var ps = new List<Param>();
                while (r.More)
                {
                    byte b = r.B[r.Pos];
                    if (b == 0xFF || b == 0x80 || b == 0xFE) { r.Pos++; break; }
                    ps.Add(ReadParam(r));
                }
                ExecRpc(proc, ps, w);
            }
            w.Finish(Tok.DoneProc);
        }

        void ExecRpc(string proc, List<Param> ps, TokenWriter w)
        {
            bool ok;
            string p = proc.ToLowerInvariant();
            if (p.StartsWith("dbo.")) p = p.Substring(4);
            if (p == "sp_executesql")
            {
                string sql = ps.Count > 0 ? ps[0].Value as string ?? "" : "";
                var args = ps.Skip(2).ToList();
                Log("rpc: " + Short(sql) + (args.Count > 0 ? "  [" + string.Join(", ", args.Select(a => a.Name + "=" + Fmt(a.Value))) + "]" : ""));
                ok = RunSql(sql, args, w, true);
            }
            else
            {
                // Plain RPC call of a procedure: run it as a PostgreSQL function returning rows.
                var args = ps.Select((a, i) => { if (string.IsNullOrEmpty(a.Name)) a.Name = "@__a" + i; return a; }).ToList();
                string sql = "SELECT * FROM " + proc + "(" + string.Join(", ", args.Select(a => a.Name)) + ")";
                Log("rpc proc: " + sql);
                ok = RunSql(sql, args, w, true);
            }
            w.U8(Tok.ReturnStatus); w.I32(ok ? 0 : -6);
            w.Done(Tok.DoneProc, ok ? 0 : TokenWriter.DoneError, 0, 0);
        }

        static string Fmt(object v) => v == null ? "NULL" : v is string s ? "'" + (s.Length > 100 ? s.Substring(0, 100) + "..." : s) + "'" : Convert.ToString(v, CultureInfo.InvariantCulture);

        static readonly DateTime Epoch1900 = new DateTime(1900, 1, 1);

        // DATETIME: days since 1900-01-01 + 1/300 s ticks, rounded to whole milliseconds as SQL Server shows them.
        static DateTime DateTimeFrom(int days, uint ticks300) =>
            Epoch1900.AddDays(days).AddMilliseconds(Math.Round(ticks300 * 10 / 3.0, MidpointRounding.AwayFromZero));

        Param ReadParam(BufReader r)
        {
            var p = new Param { Name = r.BVarChar() };
            r.U8(); // status flags
            byte type = r.U8(); p.Type = type;
            switch (type)
            {
                case 0x1F: p.Value = null; break;
                case 0x30: p.Value = (short)r.U8(); break;
                case 0x32: p.Value = r.U8() != 0; break;
                case 0x34: p.Value = (short)r.U16(); break;
                case 0x38: p.Value = r.I32(); break;
                case 0x7F: p.Value = r.I64(); break;
                case 0x3B: p.Value = BitConverter.ToSingle(r.Bytes(4), 0); break;
                case 0x3E: p.Value = BitConverter.ToDouble(r.Bytes(8), 0); break;
                case 0x3D: { int d = r.I32(); uint t = r.U32(); p.Value = DateTimeFrom(d, t); break; }
                case 0x3A: { int d = r.U16(); int m = r.U16(); p.Value = Epoch1900.AddDays(d).AddMinutes(m); break; }
                case 0x3C: { long hi = r.I32(); uint lo = r.U32(); p.Value = ((hi << 32) | lo) / 10000m; break; }
                case 0x7A: p.Value = r.I32() / 10000m; break;
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                    {
                        r.U8(); int len = r.U8();
                        if (len == 0) { p.Value = null; break; }
                        var b = r.Bytes(len);
                        p.Value = type switch
                        {
                            0x26 => len == 1 ? (object)(short)b[0] : len == 2 ? BitConverter.ToInt16(b, 0) : len == 4 ? BitConverter.ToInt32(b, 0) : (object)BitConverter.ToInt64(b, 0),
                            0x68 => b[0] != 0,
                            0x6D => len == 4 ? (object)BitConverter.ToSingle(b, 0) : BitConverter.ToDouble(b, 0),
                            0x6E => len == 4 ? BitConverter.ToInt32(b, 0) / 10000m : ((long)BitConverter.ToInt32(b, 0) << 32 | BitConverter.ToUInt32(b, 4)) / 10000m,
                            0x6F => len == 4 ? Epoch1900.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                                             : DateTimeFrom(BitConverter.ToInt32(b, 0), BitConverter.ToUInt32(b, 4)),
                            _ => (object)new Guid(b),
                        };
                        break;
                    }
                case 0x6A: case 0x6C:
                    {
                        r.U8(); r.U8(); byte scale = r.U8();
                        int len = r.U8();
                        if (len == 0) { p.Value = null; break; }
                        bool pos = r.U8() == 1;
                        var mag = r.Bytes(len - 1);
                        var big = new System.Numerics.BigInteger(mag.Concat(new byte[] { 0 }).ToArray());
                        if (!pos) big = -big;
                        p.Value = decimal.Parse(big.ToString(), CultureInfo.InvariantCulture) / (decimal)Math.Pow(10, scale);
                        break;
                    }
                case 0x28: { int len = r.U8(); if (len == 0) { p.Value = null; break; } var b = r.Bytes(3); p.Value = new DateTime(1, 1, 1).AddDays(b[0] | b[1] << 8 | b[2] << 16); break; }
                case 0x29: case 0x2A: case 0x2B:
                    {
                        byte scale = r.U8(); int len = r.U8();
                        if (len == 0) { p.Value = null; break; }
                        var b = r.Bytes(len);
                        int tlen = type == 0x29 ? len : type == 0x2A ? len - 3 : len - 5;
                        long t = 0; for (int i = tlen - 1; i >= 0; i--) t = (t << 8) | b[i];
                        long ticks = t * (long)Math.Pow(10, 7 - scale);
                        if (type == 0x29) { p.Value = new TimeSpan(ticks); break; }
                        int d = b[tlen] | b[tlen + 1] << 8 | b[tlen + 2] << 16;
                        var dt = new DateTime(1, 1, 1).AddDays(d).AddTicks(ticks);
                        if (type == 0x2B) dt = dt.AddMinutes(BitConverter.ToInt16(b, tlen + 3)).ToLocalTime();
                        p.Value = dt;
                        break;
                    }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                    {
                        int max = r.U16();
                        bool chars = type != 0xA5 && type != 0xAD;
                        if (chars) r.Bytes(5);
                        byte[] data;
                        if (max == 0xFFFF) data = ReadPlp(r);
                        else { int len = r.U16(); data = len == 0xFFFF ? null : r.Bytes(len); }
                        if (data == null) { p.Value = null; break; }
                        p.Value = !chars ? data : (type == 0xE7 || type == 0xEF) ? Encoding.Unicode.GetString(data) : (object)Encoding.Latin1.GetString(data);
                        break;
                    }
                case 0x23: case 0x63: case 0x22:
                    {
                        r.U32(); if (type != 0x22) r.Bytes(5);
                        int len = r.I32();
                        if (len == -1) { p.Value = null; break; }
                        var data = r.Bytes(len);
                        p.Value = type == 0x22 ? data : type == 0x63 ? Encoding.Unicode.GetString(data) : (object)Encoding.Latin1.GetString(data);
                        break;
                    }
                default:
                    throw new TdsError(50000, $"Unsupported parameter type 0x{type:X2} for {p.Name}");
            }
            return p;
        }

        static byte[] ReadPlp(BufReader r)
        {
            ulong total = r.U64();
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            while (true) { int n = r.I32(); if (n == 0) break; ms.Write(r.B, r.Pos, n); r.Pos += n; }
            return ms.ToArray();
        }

        void TransMgr(byte[] msg, TokenWriter w)
        {
            var r = new BufReader(msg); SkipAllHeaders(r);
            int req = r.U16();
            try
            {
                switch (req)
                {
                    case 5: Log("TM begin"); BeginTx(w); break;
                    case 7:
                        {
                            Log("TM commit");
                            r.BVarChar(); byte flags = r.More ? r.U8() : (byte)0;
                            EndTx(true, w);
                            if ((flags & 1) != 0) BeginTx(w);
                            break;
                        }
                    case 8:
                        {
                            Log("TM rollback");
                            string name = r.BVarChar(); byte flags = r.More ? r.U8() : (byte)0;
                            if (!string.IsNullOrEmpty(name) && tx != null) tx.Rollback(name);
                            else { EndTx(false, w); if ((flags & 1) != 0) BeginTx(w); }
                            break;
                        }
                    case 9: { string name = r.BVarChar(); if (tx != null) tx.Save(name); break; }
                    default: throw new TdsError(50000, "Unsupported transaction manager request " + req);
                }
                w.Done(Tok.Done, 0, 0, 0);
            }
            catch (Exception e)
            {
                WriteError(w, e);
                w.Done(Tok.Done, TokenWriter.DoneError, 0, 0);
            }
            w.Finish();
        }

        void BeginTx(TokenWriter w)
        {
            // With one PostgreSQL transaction, the first COMMIT here commits all work done since
            // the outer BEGIN. In SQL Server a nested BEGIN TRAN raises @@TRANCOUNT, and only the
            // COMMIT that brings it back to zero commits.
            if (tx != null) return; // nested BEGIN TRAN: PostgreSQL has one level; keep the outer one
            tx = pg.BeginTransaction();
            txDescriptor = BitConverter.GetBytes(++txCounter + ((long)spid << 32));
            w.EnvChange(8, txDescriptor, new byte[0]);
        }

        void EndTx(bool commit, TokenWriter w)
        {
            // A ROLLBACK with no open transaction is silently accepted here, unlike SQL Server,
            // which raises error 3903 for it.
            if (tx == null) { if (!commit) return; throw new TdsError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION."); }
            try { if (commit) tx.Commit(); else tx.Rollback(); }
            finally { tx.Dispose(); tx = null; }
            w.EnvChange(commit ? (byte)9 : (byte)10, new byte[0], txDescriptor);
        }

        // ------------------------------------------------------------ SQL execution

        /// <summary>Run a T-SQL batch; returns false when it stopped on an error.</summary>
        bool RunSql(string sql, List<Param> ps, TokenWriter w, bool inProc)
        {
            List<Stmt> stmts;
            try { stmts = TSql.Parse(sql); }
            catch (Exception e) { WriteError(w, e); w.Done(inProc ? Tok.DoneInProc : Tok.Done, TokenWriter.DoneError, 0, 0); return false; }
            try
            {
                RunList(stmts, ps, w, inProc);
                return true;
            }
            catch (Exception e)
            {
                WriteError(w, e);
                w.Done(inProc ? Tok.DoneInProc : Tok.Done, TokenWriter.DoneError, 0, 0);
                return false;
            }
        }

        void WriteError(TokenWriter w, Exception e)
        {
            int number = 50000; string msg = e.Message;
            if (e is PostgresException pe)
            {
                msg = pe.MessageText + (pe.Detail != null ? " (" + pe.Detail + ")" : "");
                number = pe.SqlState switch { "23505" => 2627, "23503" => 547, "23502" => 515, "42P01" => 208, "42703" => 207, "42883" => 195, "42601" => 102, "57014" => 3617, _ => 50000 };
            }
            else if (e is TdsError te) number = te.Number;
            else if (!(e is NpgsqlException)) Log("internal error: " + e);
            Log($"error {number}: {msg}");
            w.Error(number, 16, msg);
        }

        void RunList(List<Stmt> stmts, List<Param> ps, TokenWriter w, bool inProc)
        {
            foreach (var s in stmts)
            {
                switch (s)
                {
                    case BlockStmt b: RunList(b.Body, ps, w, inProc); break;
                    case IfStmt i:
                        {
                            string cond = TSql.Rewrite(i.Cond);
                            var rs = Query("SELECT CASE WHEN " + cond + " THEN 1 ELSE 0 END", ps, false, out _);
                            bool yes = rs.Count > 0 && rs[0].Rows.Count > 0 && Convert.ToInt32(rs[0].Rows[0][0]) == 1;
                            RunList(yes ? i.Then : (i.Else ?? new List<Stmt>()), ps, w, inProc);
                            break;
                        }
                    case SimpleStmt ss: RunSimple(ss, ps, w, inProc); break;
                }
            }
        }

        void RunSimple(SimpleStmt s, List<Param> ps, TokenWriter w, bool inProc)
        {
            var sig = s.Toks.Where(t => !t.Trivia).ToList();
            if (sig.Count == 0) return;
            string kw = sig[0].U;
            string w1 = sig.Count > 1 ? sig[1].U : "", w2 = sig.Count > 2 ? sig[2].U : "";
            byte doneTok = inProc ? Tok.DoneInProc : Tok.Done;
            if (kw == "SET" && sig.Count > 1 && sig[1].K == TK.Ident)
            {
                bool on = w2 == "ON";
                switch (w1)
                {
                    case "NO_BROWSETABLE": noBrowseTable = on; return;
                    case "FMTONLY": fmtOnly = on; return;
                    case "NOCOUNT": noCount = on; return;
                    case "DATEFORMAT":
                        {
                            string f = w2.Trim('\'').ToLowerInvariant();
                            // ydm is mapped to YMD, and dym or myd fall through to MDY, whereas
                            // SQL Server honours all six date orders.
                            string style = f == "dmy" ? "ISO, DMY" : f == "ymd" || f == "ydm" ? "ISO, YMD" : "ISO, MDY";
                            Exec($"SET DateStyle = '{style}'");
                            return;
                        }
                    default: return; // other SET options: ignored
                }
            }
            // USE does not switch the database and PRINT returns no message, and neither writes a
            // DONE token. SQL Server changes the current database on USE and returns the PRINT
            // text as an informational message.
            if (kw == "USE" || kw == "PRINT") return;
            if ((kw == "BEGIN" && (w1 == "TRAN" || w1 == "TRANSACTION")))
            { BeginTx(w); w.Done(doneTok, 0, 0, 0); return; }
            if (kw == "COMMIT") { EndTx(true, w); w.Done(doneTok, 0, 0, 0); return; }
            if (kw == "ROLLBACK") { EndTx(false, w); w.Done(doneTok, 0, 0, 0); return; }
            if (kw == "EXEC" || kw == "EXECUTE")
            {
                // EXEC proc args -> SELECT * FROM proc(args)
                int i = 1; string name = "";
                while (i < sig.Count && (sig[i].K == TK.Ident || sig[i].K == TK.QIdent || sig[i].K == TK.Dot)) name += sig[i++].Name;
                var rest = s.Toks.SkipWhile(t => t != (i < sig.Count ? sig[i] : null)).ToList();
                var call = TSql.Tokenize("SELECT * FROM " + name + "(");
                call.AddRange(rest); call.Add(new Token(TK.RParen, ")"));
                s = new SimpleStmt { Toks = call };
            }

            string pgSql = TSql.Rewrite(s.Toks);
            if (pgSql.Length == 0) return;
            string first = pgSql.TrimStart('(', ' ').Split(' ', '\n', '\t', '\r')[0].ToUpperInvariant();
            bool isQuery = first == "SELECT" || first == "WITH" || first == "VALUES" || pgSql.IndexOf("RETURNING", StringComparison.OrdinalIgnoreCase) >= 0;
            if (fmtOnly && !isQuery) { w.Done(doneTok, 0, 0, 0); return; }

            var spell = new Dictionary<string, string>();
            TSql.CollectSpellings(s.Toks, spell);
            var results = Query(pgSql, ps, fmtOnly, out long affected);
            foreach (var rs in results)
            {
                foreach (var c in rs.Cols) c.Name = Names.Spell(c.Name, spell);
                if (noBrowseTable || fmtOnly) AddKeyInfo(rs, spell);
                Encoder.Type(rs);
                Encoder.ColMetadata(w, rs);
                if (noBrowseTable) Encoder.BrowseInfo(w, rs);
                foreach (var row in rs.Rows) Encoder.Row(w, rs, row);
                w.Done(doneTok, noCount ? 0 : TokenWriter.DoneCount, 0xC1, rs.Rows.Count);
            }
            if (results.Count == 0)
            {
                int cur = first == "INSERT" ? 0xC3 : first == "DELETE" ? 0xC4 : first == "UPDATE" ? 0xC5 : 0;
                bool count = affected >= 0 && cur != 0 && !noCount;
                w.Done(doneTok, count ? TokenWriter.DoneCount : 0, cur, Math.Max(0, affected));
            }
        }

        void Exec(string sql)
        {
            using var cmd = new NpgsqlCommand(sql, pg, tx);
            cmd.ExecuteNonQuery();
        }

        /// <summary>Run one PostgreSQL statement (with a savepoint inside an explicit transaction) and buffer its results.</summary>
        List<ResultSet> Query(string sql, List<Param> ps, bool schemaOnly, out long affected)
        {
            try { return QueryOnce(sql, ps, schemaOnly, false, out affected); }
            catch (PostgresException e) when (ps != null && ps.Count > 0 && (e.SqlState == "42P08" || e.SqlState == "42P18"))
            {
                // A parameter used in two contexts: retry with the parameters typed as the client declared them.
                return QueryOnce(sql, ps, schemaOnly, true, out affected);
            }
        }

        List<ResultSet> QueryOnce(string sql, List<Param> ps, bool schemaOnly, bool typed, out long affected)
        {
            var results = new List<ResultSet>();
            affected = -1;
            bool sp = tx != null;
            if (sp) Exec("SAVEPOINT tds_stmt");
            try
            {
                using (var cmd = new NpgsqlCommand(sql, pg, tx))
                {
                    cmd.CommandTimeout = 0;
                    if (ps != null) foreach (var p in ps) cmd.Parameters.Add(typed ? ToNpgsqlTyped(p) : ToNpgsql(p));
                    using var rdr = cmd.ExecuteReader(schemaOnly ? CommandBehavior.SchemaOnly : CommandBehavior.Default);
                    do
                    {
                        if (rdr.FieldCount == 0) continue;
                        var rs = new ResultSet();
                        var schema = rdr.GetColumnSchema();
                        for (int i = 0; i < rdr.FieldCount; i++)
                        {
                            var cs = schema[i];
                            rs.Cols.Add(new Col
                            {
                                Name = rdr.GetName(i), TypeOid = cs.TypeOID, TableOid = cs.TableOID, AttNum = cs.ColumnAttributeNumber ?? 0,
                                DeclSize = cs.ColumnSize ?? -1, DeclPrec = cs.NumericPrecision ?? -1, DeclScale = cs.NumericScale ?? -1,
                            });
                        }
                        if (!schemaOnly)
                            while (rdr.Read())
                            {
                                var row = new object[rdr.FieldCount];
                                for (int i = 0; i < row.Length; i++)
                                {
                                    if (rdr.IsDBNull(i)) continue;
                                    try { row[i] = rdr.GetValue(i); }
                                    catch (Exception) { row[i] = rdr.GetFieldValue<string>(i); }
                                }
                                rs.Rows.Add(row);
                            }
                        results.Add(rs);
                    } while (rdr.NextResult());
                    rdr.Close();
                    affected = rdr.RecordsAffected;
                }
                if (sp) Exec("RELEASE SAVEPOINT tds_stmt");
            }
            catch (PostgresException)
            {
                Log("failed PostgreSQL statement: " + Short(sql));
                if (sp) { try { Exec("ROLLBACK TO SAVEPOINT tds_stmt"); Exec("RELEASE SAVEPOINT tds_stmt"); } catch (Exception e2) { Log("savepoint rollback failed: " + e2.Message); } }
                throw;
            }
            return results;
        }

        // Parameters go to PostgreSQL untyped (as text) where possible, so that PostgreSQL infers
        // the type from the context, much as SQL Server converts implicitly ('5' = int column, ...).
        // Dates and binary are typed.
        static NpgsqlParameter ToNpgsql(Param p)
        {
            string name = p.Name.TrimStart('@');
            object v = p.Value;
            switch (v)
            {
                case null: return new NpgsqlParameter(name, NpgsqlDbType.Unknown) { Value = DBNull.Value };
                case byte[] b: return new NpgsqlParameter(name, NpgsqlDbType.Bytea) { Value = b };
                case bool bo: return new NpgsqlParameter(name, NpgsqlDbType.Unknown) { Value = bo ? "1" : "0" };
                case DateTime dt: return new NpgsqlParameter(name, NpgsqlDbType.Timestamp) { Value = DateTime.SpecifyKind(dt, DateTimeKind.Unspecified) };
                case TimeSpan ts: return new NpgsqlParameter(name, NpgsqlDbType.Unknown) { Value = ts.ToString("c", CultureInfo.InvariantCulture) };
                case double d: return new NpgsqlParameter(name, NpgsqlDbType.Unknown) { Value = d.ToString("R", CultureInfo.InvariantCulture) };
                case float f: return new NpgsqlParameter(name, NpgsqlDbType.Unknown) { Value = f.ToString("R", CultureInfo.InvariantCulture) };
                case IFormattable fm: return new NpgsqlParameter(name, NpgsqlDbType.Unknown) { Value = fm.ToString(null, CultureInfo.InvariantCulture) };
                default: return new NpgsqlParameter(name, NpgsqlDbType.Unknown) { Value = v.ToString() };
            }
        }

        static NpgsqlParameter ToNpgsqlTyped(Param p)
        {
            string name = p.Name.TrimStart('@');
            NpgsqlDbType t = p.Type switch
            {
                0x30 or 0x34 => NpgsqlDbType.Smallint, 0x38 => NpgsqlDbType.Integer, 0x7F => NpgsqlDbType.Bigint,
                0x26 => p.Value is long ? NpgsqlDbType.Bigint : p.Value is short ? NpgsqlDbType.Smallint : NpgsqlDbType.Integer,
                0x32 or 0x68 => NpgsqlDbType.Boolean, 0x3B => NpgsqlDbType.Real, 0x3E or 0x6D => NpgsqlDbType.Double,
                0x6A or 0x6C or 0x3C or 0x7A or 0x6E => NpgsqlDbType.Numeric,
                0x3D or 0x3A or 0x6F or 0x2A or 0x2B => NpgsqlDbType.Timestamp, 0x28 => NpgsqlDbType.Date,
                0x29 => NpgsqlDbType.Time, 0x24 => NpgsqlDbType.Uuid,
                0xA5 or 0xAD or 0x22 => NpgsqlDbType.Bytea,
                _ => NpgsqlDbType.Text,
            };
            object v = p.Value ?? (object)DBNull.Value;
            if (v is DateTime dt) v = DateTime.SpecifyKind(dt, DateTimeKind.Unspecified);
            if (t == NpgsqlDbType.Text && !(v is DBNull) && !(v is string)) v = Convert.ToString(v, CultureInfo.InvariantCulture);
            return new NpgsqlParameter(name, t) { Value = v };
        }

        /// <summary>Base table / column / key / identity / nullability for columns that come from tables.</summary>
        void AddKeyInfo(ResultSet rs, Dictionary<string, string> spell)
        {
            var oids = rs.Cols.Where(c => c.TableOid != 0 && !tableCache.ContainsKey(c.TableOid)).Select(c => c.TableOid).Distinct().ToArray();
            if (oids.Length > 0)
            {
                using (var cmd = new NpgsqlCommand(@"
                    SELECT c.oid, c.relname, a.attnum, a.attname, a.attnotnull,
                           (a.attidentity <> '' OR coalesce(pg_get_expr(d.adbin, d.adrelid), '') LIKE 'nextval(%') AS ident
                    FROM pg_class c JOIN pg_attribute a ON a.attrelid = c.oid AND a.attnum > 0 AND NOT a.attisdropped
                    LEFT JOIN pg_attrdef d ON d.adrelid = c.oid AND d.adnum = a.attnum
                    WHERE c.oid = ANY(@o::bigint[]::oid[])", pg, tx))
                {
                    cmd.Parameters.AddWithValue("o", oids.Select(o => (long)o).ToArray());
                    using var r = cmd.ExecuteReader();
                    while (r.Read())
                    {
                        uint oid = (uint)r.GetFieldValue<uint>(0);
                        if (!tableCache.TryGetValue(oid, out var tm)) tableCache[oid] = tm = new TableMeta { Name = r.GetString(1) };
                        tm.Cols[r.GetInt16(2)] = (r.GetString(3), r.GetBoolean(4), r.GetBoolean(5));
                    }
                }
                using (var cmd = new NpgsqlCommand(@"
                    SELECT indrelid, indkey::int2[] FROM pg_index
                    WHERE indrelid = ANY(@o::bigint[]::oid[]) AND indisunique AND indpred IS NULL AND indexprs IS NULL
                    ORDER BY indrelid, indisprimary DESC, indexrelid", pg, tx))
                {
                    cmd.Parameters.AddWithValue("o", oids.Select(o => (long)o).ToArray());
                    using var r = cmd.ExecuteReader();
                    var done = new HashSet<uint>();
                    while (r.Read())
                    {
                        uint oid = r.GetFieldValue<uint>(0);
                        if (!done.Add(oid) || !tableCache.TryGetValue(oid, out var tm)) continue;
                        foreach (var k in r.GetFieldValue<short[]>(1)) tm.Key.Add(k);
                    }
                }
            }
            foreach (var c in rs.Cols)
            {
                if (c.TableOid == 0 || !tableCache.TryGetValue(c.TableOid, out var tm) || !tm.Cols.TryGetValue(c.AttNum, out var a)) continue;
                c.BaseTable = Names.Spell(tm.Name, spell);
                c.BaseColumn = Names.Spell(a.name, spell);
                c.Nullable = !a.notNull;
                c.IsIdentity = a.ident;
                c.IsKey = tm.Key.Contains((short)c.AttNum);
                c.Computed = false;
            }
        }
    }
}
