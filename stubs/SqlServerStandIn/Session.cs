// SQL Server stand-in (not SQL Server): one client connection. Answers the login, text batches,
// RPC calls (stored procedures, sp_executesql, sp_prepexec, sp_execute) and transaction requests
// of System.Data.SqlClient, and hands every statement to PostgreSQL through Npgsql.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Npgsql;
using NpgsqlTypes;

namespace SqlServerStandIn
{
    class Rows
    {
        public List<string> Names = new(), PgTypes = new();
        public List<uint> TableOids = new();
        public List<object[]> Data = new();
        public int Affected = -1;
        public bool HasColumns => Names.Count > 0;
    }

    class Param { public string Name; public bool Output; public TypeInfo Type; public object Value; }

    class Session
    {
        const string XmlColumn = "XML_F52E2B61-18A1-11d1-B105-00805F49916B";
        readonly NetworkStream ns;
        readonly string pgConn;
        NpgsqlConnection pg;
        NpgsqlTransaction tx;
        long txId;
        readonly Dictionary<int, (string Sql, List<string> Names)> prepared = new();
        int nextHandle = 1;
        TdsWriter w;
        readonly List<long> dones = new();

        public Session(Socket s, string pgConnString) { ns = new NetworkStream(s, true); pgConn = pgConnString; }

        public void Run()
        {
            try
            {
                while (true)
                {
                    var (type, status, payload) = ReadMessage();
                    if (type < 0) break;
                    w = new TdsWriter();
                    dones.Clear();
                    if ((status & 0x18) != 0) Reset((status & 0x08) != 0);
                    try
                    {
                        switch (type)
                        {
                            case 0x12: PreLogin(); break;
                            case 0x10: Login(payload); break;
                            case 0x01: Batch(payload); break;
                            case 0x03: Rpc(payload); break;
                            case 0x0E: TransactionManager(payload); break;
                            case 0x06: Done(0xFD, 0x20, 0, 0); break;
                            default: throw new SqlError(40000, "Unsupported TDS message type " + type);
                        }
                    }
                    catch (Exception e) { Fail(e, 0xFD); }
                    Send(0x04, w.Ms.ToArray());
                }
            }
            catch (IOException) { }
            catch (Exception e) { Console.Error.WriteLine(e); }
            finally { try { tx?.Rollback(); } catch { } pg?.Dispose(); ns.Dispose(); }
        }

        (int, int, byte[]) ReadMessage()
        {
            var ms = new MemoryStream();
            int type = -1, status = 0, first = -1;
            var head = new byte[8];
            do
            {
                if (!ReadFull(head, 8)) return (-1, 0, null);
                type = head[0]; status = head[1];
                if (first < 0) first = status;
                int len = head[2] << 8 | head[3];
                var body = new byte[len - 8];
                if (!ReadFull(body, body.Length)) return (-1, 0, null);
                ms.Write(body);
            } while ((status & 0x01) == 0);
            return (type, first, ms.ToArray());
        }

        bool ReadFull(byte[] buf, int n)
        {
            for (int got = 0; got < n;)
            {
                int k = ns.Read(buf, got, n - got);
                if (k <= 0) return false;
                got += k;
            }
            return true;
        }

        void Send(int type, byte[] data)
        {
            // Every DONE but the last says that more results follow.
            foreach (var pos in dones.Take(Math.Max(0, dones.Count - 1))) data[pos + 1] |= 0x01;
            const int max = 4096 - 8;
            byte id = 1;
            for (int off = 0; off < data.Length || off == 0; off += max)
            {
                int n = Math.Min(max, data.Length - off);
                bool last = off + n >= data.Length;
                var head = new byte[] { (byte)type, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 52, id++, 0 };
                ns.Write(head);
                ns.Write(data, off, n);
                if (last) break;
            }
            ns.Flush();
        }

        void Done(int token, int status, int curCmd, long count)
        {
            dones.Add(w.Ms.Position);
            w.Done(token, status, count);
            var buf = w.Ms.GetBuffer();
            long at = w.Ms.Position - 10;
            buf[at] = (byte)curCmd; buf[at + 1] = (byte)(curCmd >> 8);
        }

        void Fail(Exception e, int doneToken)
        {
            int number = 50000; string msg = e.Message;
            switch (e)
            {
                case SqlError s: number = s.Number; break;
                case PostgresException p:
                    msg = p.MessageText;
                    if (p.SqlState is "42P01" or "42703" or "42883") Program.ReloadCatalog(); // made since the last load?
                    number = p.SqlState switch
                    {
                        "23505" => 2627, "23503" => 547, "23502" => 515, "42P01" => 208, "42703" => 207, "42883" => 2812,
                        "42601" => 102, "22012" => 8134, "22P02" => 245, "22001" => 8152, "40P01" => 1205, "P0001" => 50000,
                        _ => 50000
                    };
                    break;
                default: Console.Error.WriteLine(e); break;
            }
            w.Error(number, 16, msg);
            Done(doneToken, 0x02, 0, 0);
        }

        void Reset(bool rollback)
        {
            if (rollback && tx != null) { try { tx.Rollback(); } catch { } tx = null; }
            prepared.Clear();
            w.EnvChange(18, new byte[0], new byte[0]);
        }

        // ---- login ----

        void PreLogin()
        {
            var opts = new (byte token, byte[] data)[]
            {
                (0x00, new byte[] { 16, 0, 0x07, 0xD0, 0, 0 }), (0x01, new byte[] { 0x02 }), (0x02, new byte[] { 0 }),
                (0x03, new byte[0]), (0x04, new byte[] { 0 })
            };
            int offset = opts.Length * 5 + 1;
            foreach (var (token, data) in opts)
            {
                w.Byte(token); w.Byte(offset >> 8); w.Byte(offset); w.Byte(data.Length >> 8); w.Byte(data.Length);
                offset += data.Length;
            }
            w.Byte(0xFF);
            foreach (var (_, data) in opts) w.Bytes(data);
        }

        void Login(byte[] p)
        {
            var r = new TdsReader(p, 68);
            int dbOff = r.UShort(), dbLen = r.UShort();
            string db = Encoding.Unicode.GetString(p, dbOff, dbLen * 2);
            pg = new NpgsqlConnection(pgConn);
            pg.Open();
            if (db == "") db = pg.Database;
            w.EnvChange(1, db, "master");
            w.EnvChange(7, TypeInfo.Collation, new byte[0]);
            w.EnvChange(2, "us_english", "");
            var ack = new TdsWriter();
            ack.Byte(1); ack.Bytes(new byte[] { 0x74, 0, 0, 0x04 }); ack.BVarChar("Microsoft SQL Server"); ack.Bytes(new byte[] { 16, 0, 0x07, 0xD0 });
            w.Byte(0xAD); w.UShort((int)ack.Ms.Length); w.Bytes(ack.Ms.ToArray());
            w.EnvChange(4, "8000", "4096");
            Done(0xFD, 0, 0, 0);
        }

        // ---- transactions ----

        void TransactionManager(byte[] p)
        {
            var r = new TdsReader(p);
            r.SkipAllHeaders();
            int req = r.UShort();
            switch (req)
            {
                case 5: Begin(r.Byte()); break;
                case 7: Commit(); break;
                case 8: Rollback(); break;
                default: throw new SqlError(40000, "Unsupported transaction request " + req);
            }
            Done(0xFD, 0, 0, 0);
        }

        void Begin(int isolation)
        {
            if (tx != null) return;
            tx = pg.BeginTransaction(isolation switch { 3 or 5 => IsolationLevel.RepeatableRead, 4 => IsolationLevel.Serializable, _ => IsolationLevel.ReadCommitted });
            w.EnvChange(8, BitConverter.GetBytes(++txId), new byte[0]);
        }

        void Commit()
        {
            if (tx == null) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
            try { tx.Commit(); } finally { tx = null; w.EnvChange(9, new byte[0], BitConverter.GetBytes(txId)); }
        }

        void Rollback()
        {
            if (tx == null) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
            try { tx.Rollback(); } finally { tx = null; w.EnvChange(10, new byte[0], BitConverter.GetBytes(txId)); }
        }

        // ---- PostgreSQL ----

        NpgsqlCommand Command(string sql, IList<object> args)
        {
            var cmd = new NpgsqlCommand(sql, pg, tx);
            if (args != null)
                foreach (var a in args) cmd.Parameters.Add(new NpgsqlParameter { Value = PgText(a), NpgsqlDbType = NpgsqlDbType.Unknown });
            return cmd;
        }

        static object PgText(object v) => v switch
        {
            null or DBNull => DBNull.Value,
            string s => s,
            bool b => b ? "true" : "false",
            DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fffffff", CultureInfo.InvariantCulture),
            DateTimeOffset o => o.ToString("yyyy-MM-dd HH:mm:ss.fffffffzzz", CultureInfo.InvariantCulture),
            byte[] b => "\\x" + Convert.ToHexString(b),
            IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
            _ => v.ToString()
        };

        void Exec(string sql) { using var c = Command(sql, null); c.ExecuteNonQuery(); }

        /// <summary>Runs one statement. Inside a transaction a savepoint keeps a failed statement from
        /// aborting the transaction, as SQL Server goes on after a statement error.</summary>
        Rows Query(string sql, IList<object> args)
        {
            if (Program.Trace) Console.WriteLine(sql);
            if (tx != null) Exec("SAVEPOINT standin_stmt");
            try
            {
                var rows = new Rows();
                using (var cmd = Command(sql, args))
                using (var rd = cmd.ExecuteReader())
                {
                    var schema = rd.FieldCount > 0 ? rd.GetColumnSchema() : null;
                    for (int i = 0; i < rd.FieldCount; i++)
                    {
                        rows.Names.Add(rd.GetName(i));
                        rows.PgTypes.Add(Regex.Replace(rd.GetDataTypeName(i), @"\(.*?\)", ""));
                        rows.TableOids.Add(schema[i].TableOID);
                    }
                    while (rd.Read())
                    {
                        var row = new object[rd.FieldCount];
                        for (int i = 0; i < row.Length; i++)
                            row[i] = rd.IsDBNull(i) ? DBNull.Value : rows.PgTypes[i] == "numeric" ? rd.GetDecimal(i) : rd.GetValue(i);
                        rows.Data.Add(row);
                    }
                    rows.Affected = rd.RecordsAffected;
                }
                if (tx != null) Exec("RELEASE SAVEPOINT standin_stmt");
                return rows;
            }
            catch (PostgresException)
            {
                if (tx != null) Exec("ROLLBACK TO SAVEPOINT standin_stmt");
                throw;
            }
        }

        // ---- results ----

        static TypeInfo ColumnType(string pgType, IEnumerable<object> values)
        {
            var vals = values.Where(v => v is not DBNull).ToList();
            switch (pgType)
            {
                case "smallint": return TypeInfo.Of(0x26, 2);
                case "integer": return TypeInfo.Of(0x26, 4);
                case "bigint": return TypeInfo.Of(0x26, 8);
                case "boolean": return TypeInfo.Of(0x68, 1);
                case "real": return TypeInfo.Of(0x6D, 4);
                case "double precision": return TypeInfo.Of(0x6D, 8);
                case "money": return TypeInfo.Of(0x6E, 8);
                case "numeric": return TypeInfo.Of(0x6C, 17, 38, (byte)vals.Select(v => (int)((decimal)v).Scale).DefaultIfEmpty(0).Max());
                case "timestamp without time zone": case "timestamp with time zone": return TypeInfo.Of(0x6F, 8);
                case "date": return TypeInfo.Of(0x28);
                case "time without time zone": return TypeInfo.Of(0x29, 0, 0, 7);
                case "uuid": return TypeInfo.Of(0x24, 16);
                case "bytea": return TypeInfo.Of(0xA5, vals.Any(v => ((byte[])v).Length > 8000) ? 0xFFFF : 8000);
                case "xml": return TypeInfo.Xml();
                default: return TypeInfo.NVarChar(vals.Any(v => TdsWriter.Text(v).Length > 4000));
            }
        }

        void SendRows(Rows r, IList<string> names, int doneToken)
        {
            var types = Enumerable.Range(0, r.Names.Count).Select(i => ColumnType(r.PgTypes[i], r.Data.Select(d => d[i]))).ToList();
            w.ColMetadata(names.Zip(types).ToList());
            foreach (var row in r.Data)
            {
                w.Byte(0xD1);
                for (int i = 0; i < row.Length; i++) w.Value(types[i], row[i]);
            }
            Done(doneToken, 0x10, 0xC1, r.Data.Count);
        }

        /// <summary>The names SQL Server gives the columns: as written in the select list, "" for an
        /// unnamed expression, the declared name for what a * brings.</summary>
        static List<string> ColumnNames(Stmt st, Rows r)
        {
            var names = r.Names.Select(n => n == "?column?" ? "" : n).ToList();
            var el = st?.Elements;
            if (el == null || el.Count(e => e.Star) > 1) return names;
            int starWidth = r.Names.Count - (el.Count - el.Count(e => e.Star));
            for (int i = 0, col = 0; i < el.Count && col < names.Count; i++)
                if (el[i].Star) col += starWidth;
                else names[col++] = el[i].Name;
            return names;
        }

        /// <summary>For FOR XML AUTO: the element each column belongs to (the table alias, or its name as written).</summary>
        List<string> AutoElements(Stmt st, Rows r)
        {
            var cat = Program.Catalog;
            var el = st.Elements;
            int starWidth = r.Names.Count - (el.Count - el.Count(e => e.Star));
            var quals = new List<string>();
            foreach (var e in el)
                for (int k = 0; k < (e.Star ? (el.Count(x => x.Star) == 1 ? starWidth : 0) : 1); k++) quals.Add(e.Qualifier);
            var result = new List<string>();
            for (int i = 0; i < r.Names.Count; i++)
            {
                string q = i < quals.Count ? quals[i] : null;
                string name = null;
                if (q != null) name = st.Tables.FirstOrDefault(t => string.Equals(t.Alias, q, StringComparison.OrdinalIgnoreCase)).Alias
                                      ?? st.Tables.FirstOrDefault(t => string.Equals(t.Name, q, StringComparison.OrdinalIgnoreCase)).Name ?? q;
                else if (cat.Table(r.TableOids[i]) is string table)
                {
                    var t = st.Tables.FirstOrDefault(x => string.Equals(x.Name, table, StringComparison.OrdinalIgnoreCase));
                    name = t.Alias ?? t.Name;
                }
                result.Add(name ?? (result.Count > 0 ? result[^1] : st.Tables.Select(t => t.Alias ?? t.Name).FirstOrDefault() ?? "row"));
            }
            return result;
        }

        void SendXml(Stmt st, Rows r, int doneToken)
        {
            var names = ColumnNames(st, r);
            var xml = ForXml.Build(st.Xml, r, names, st.Xml.Mode == "AUTO" ? AutoElements(st, r) : null);
            var rows = new Rows();
            if (st.Xml.Type)
            {
                rows.Names.Add(XmlColumn); rows.PgTypes.Add("xml");
                rows.Data.Add(new object[] { (object)xml ?? DBNull.Value });
            }
            else
            {
                rows.Names.Add(XmlColumn); rows.PgTypes.Add("text");
                for (int i = 0; xml != null && i < xml.Length; i += 2033)
                    rows.Data.Add(new object[] { xml.Substring(i, Math.Min(2033, xml.Length - i)) });
            }
            SendRows(rows, rows.Names, doneToken);
        }

        // ---- text batches ----

        void Batch(byte[] p)
        {
            var r = new TdsReader(p);
            r.SkipAllHeaders();
            RunText(r.Unicode((p.Length - r.Pos) / 2), null, null, 0xFD);
        }

        /// <summary>Translates and runs each statement of a T-SQL text; stops at the first error.</summary>
        void RunText(string text, IDictionary<string, string> vars, IList<object> args, int doneToken)
        {
            vars ??= new Dictionary<string, string>();
            args = args == null ? new List<object>() : new List<object>(args);
            List<Stmt> stmts;
            try { stmts = Translator.Translate(text, Program.Catalog, vars); }
            catch (Exception e) { Fail(e, doneToken); return; }
            foreach (var st in stmts)
            {
                try
                {
                    switch (st.Kind)
                    {
                        case "nop": continue;
                        case "declare": while (args.Count < vars.Count) args.Add(DBNull.Value); goto case "assign";
                        case "assign":
                            {
                                var set = Query(st.Sql, ArgsOf(st, args));
                                if (set.Data.Count > 0)
                                    for (int i = 0; i < st.Targets.Count; i++)
                                        args[int.Parse(vars[st.Targets[i].ToLowerInvariant()].Substring(1)) - 1] = set.Data[^1][i];
                                continue;
                            }
                        case "exec":
                            {
                                var vals = st.Args.Count == 0 ? null : Query("SELECT " + string.Join(", ", st.Args.Select(a => a.Value)), ArgsOf(st, args)).Data[0];
                                var ps = st.Args.Select((a, i) => new Param { Name = a.Name, Value = vals[i], Type = TypeInfo.NVarChar(true) }).ToList();
                                CallProcedure(st.Proc, ps);
                                continue;
                            }
                    }
                    var rows = Query(st.Sql, ArgsOf(st, args));
                    if (st.Xml != null) SendXml(st, rows, doneToken);
                    else if (rows.HasColumns) SendRows(rows, ColumnNames(st, rows), doneToken);
                    else if (rows.Affected >= 0) Done(doneToken, 0x10, 0xC5, rows.Affected);
                    else Done(doneToken, 0, 0xC5, 0);
                }
                catch (Exception e) when (e is PostgresException or SqlError or NpgsqlException or FormatException or InvalidCastException or System.Xml.XmlException)
                {
                    Fail(e, doneToken);
                    return;
                }
            }
            if (stmts.Count == 0 || dones.Count == 0) Done(doneToken, 0, 0, 0);
        }

        static List<object> ArgsOf(Stmt st, IList<object> args) => st.Used.Select(i => i <= args.Count ? args[i - 1] : DBNull.Value).ToList();

        // ---- RPC ----

        void Rpc(byte[] p)
        {
            var r = new TdsReader(p);
            r.SkipAllHeaders();
            while (!r.Eof)
            {
                int nameLen = r.UShort(), procId = 0;
                string name = null;
                if (nameLen == 0xFFFF) procId = r.UShort(); else name = r.Unicode(nameLen);
                r.UShort();
                var ps = new List<Param>();
                while (!r.Eof && p[r.Pos] != 0xFF && p[r.Pos] != 0x80 && p[r.Pos] != 0xFE)
                {
                    var prm = new Param { Name = r.BVarChar(), Output = (r.Byte() & 0x01) != 0 };
                    prm.Type = r.ReadTypeInfo();
                    prm.Value = r.ReadValue(prm.Type);
                    ps.Add(prm);
                }
                if (!r.Eof) r.Byte();
                var key = name?.ToLowerInvariant();
                try
                {
                    if (procId == 10 || key == "sp_executesql") ExecuteSql(ps);
                    else if (procId == 13 || key == "sp_prepexec") PrepExec(ps);
                    else if (procId == 12 || key == "sp_execute") Execute(ps);
                    else CallProcedure(name, ps);
                }
                catch (Exception e) { Fail(e, 0xFE); }
            }
        }

        void EndProc(List<Param> ps, Dictionary<string, object> outputs)
        {
            w.Byte(0x79); w.Int(0);
            for (int i = 0; i < ps.Count; i++)
            {
                var prm = ps[i];
                if (!prm.Output) continue;
                object v = outputs != null && outputs.TryGetValue(prm.Name.TrimStart('@'), out var o) ? o : prm.Value;
                var t = prm.Type;
                if (t.IsChar && !t.IsPlp && TdsWriter.Text(v ?? "").Length * 2 > t.MaxLen) t = TypeInfo.Of(t.Type, 0xFFFF);
                if (t.Type is 0x23 or 0x63) t = TypeInfo.NVarChar(true);
                if (t.Type is 0x6A or 0x6C && v is decimal d) t = TypeInfo.Of(t.Type, 17, 38, (byte)Math.Max(t.Scale, (int)d.Scale));
                w.Byte(0xAC); w.UShort(i); w.BVarChar(prm.Name); w.Byte(0x01); w.Int(0); w.UShort(0x0009);
                w.WriteTypeInfo(t); w.Value(t, v);
            }
            Done(0xFE, 0, 0xE0, 0);
        }

        static readonly Regex DeclName = new(@"(@\w+)\s+[^,]+?(?:\([^)]*\))?\s*(?:out(?:put)?)?\s*(?:,|$)", RegexOptions.IgnoreCase);
        static List<string> DeclaredNames(object decl) =>
            decl is string s ? DeclName.Matches(s).Select(m => m.Groups[1].Value).ToList() : new List<string>();

        void RunWithParams(string sql, List<string> declared, List<Param> values)
        {
            var vars = new Dictionary<string, string>();
            var args = new List<object>();
            for (int i = 0; i < values.Count; i++)
            {
                var n = values[i].Name != "" ? values[i].Name : i < declared.Count ? declared[i] : "@p" + i;
                vars[n.ToLowerInvariant()] = "$" + (i + 1);
                args.Add(values[i].Value);
            }
            RunText(sql, vars, args, 0xFF);
        }

        void ExecuteSql(List<Param> ps)
        {
            RunWithParams((string)ps[0].Value, DeclaredNames(ps.Count > 1 ? ps[1].Value : null), ps.Skip(2).ToList());
            EndProc(ps, null);
        }

        void PrepExec(List<Param> ps)
        {
            int handle = nextHandle++;
            var names = DeclaredNames(ps[1].Value);
            prepared[handle] = ((string)ps[2].Value, names);
            RunWithParams((string)ps[2].Value, names, ps.Skip(3).ToList());
            EndProc(ps, new Dictionary<string, object> { [""] = handle });
        }

        void Execute(List<Param> ps)
        {
            int handle = Convert.ToInt32(ps[0].Value);
            if (!prepared.TryGetValue(handle, out var pr)) throw new SqlError(8179, $"Could not find prepared statement with handle {handle}.");
            RunWithParams(pr.Sql, pr.Names, ps.Skip(1).ToList());
            EndProc(ps, null);
        }

        /// <summary>Calls the PostgreSQL function or procedure of the same name. Its OUT/INOUT values
        /// come back as the output parameters; a set-returning function's rows are the procedure's
        /// result set.</summary>
        void CallProcedure(string rawName, List<Param> ps)
        {
            var name = rawName.Split('.').Last().Trim('[', ']', '"');
            var pi = Program.Catalog.Proc(name);
            if (pi == null) { Program.ReloadCatalog(); pi = Program.Catalog.Proc(name); }
            if (pi == null) throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
            var callArgs = new List<string>();
            var args = new List<object>();
            var given = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            int position = 0;
            foreach (var prm in ps)
            {
                var pn = prm.Name.TrimStart('@').Trim();
                // Katios and Lorrinix are one name: callers of one procedure pass its company either way.
                var arg = pn != "" ? pi.Args.Where(a => string.Equals(a.Name, pn, StringComparison.OrdinalIgnoreCase))
                                       .Concat(pi.Args.Where(a => string.Equals(KatiosName(a.Name), KatiosName(pn), StringComparison.OrdinalIgnoreCase))).FirstOrDefault()
                                   : pi.Args.Where(a => a.Mode is 'i' or 'b').ElementAtOrDefault(position);
                position++;
                if (arg.Name == null) throw new SqlError(8145, $"{prm.Name} is not a parameter for procedure {name}.");
                if (arg.Mode == 'o') continue;
                given.Add(arg.Name);
                args.Add(prm.Value);
                callArgs.Add($"\"{arg.Name}\" => ${args.Count}");
            }
            if (pi.IsProc)
                foreach (var a in pi.Args.Where(a => a.Mode == 'o' || (a.Mode == 'b' && !given.Contains(a.Name))))
                    callArgs.Add($"\"{a.Name}\" => NULL");
            var sql = (pi.IsProc ? "CALL" : "SELECT * FROM") + $" \"{pi.Name}\"({string.Join(", ", callArgs)})";

            bool local = tx == null;
            if (local) tx = pg.BeginTransaction();
            try
            {
                var rows = Query(sql, args);
                var outputs = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                bool outRow = pi.IsProc || (!pi.RetSet && pi.Args.Any(a => a.Mode is 'o' or 'b'));
                if (outRow)
                    for (int i = 0; i < rows.Names.Count && rows.Data.Count > 0; i++) outputs[rows.Names[i]] = rows.Data[0][i];
                else if (pi.RetType != "void" && rows.HasColumns)
                    SendRows(rows, rows.Names.Select(n => n.Equals(pi.Name, StringComparison.OrdinalIgnoreCase) && !pi.RetSet ? "" : n).ToList(), 0xFF);
                if (local) { tx.Commit(); tx = null; }
                EndProc(ps, outputs);
            }
            catch
            {
                if (local && tx != null) { try { tx.Rollback(); } catch { } tx = null; }
                throw;
            }
        }

        static string KatiosName(string n) => Regex.Replace(n, "lorrinix", "katios", RegexOptions.IgnoreCase);
    }
}
