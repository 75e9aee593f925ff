// Stand-in for Microsoft SQL Server, which can't be had here.
// A loopback server that speaks the part of TDS 7.4 that System.Data.SqlClient (Mono) uses for the
// project's calls: pre-login (no encryption), login, SQL batch, RPC (sp_executesql and named stored
// procedures with parameters), result sets, row counts and errors. Each statement runs on SQLite
// (Mono.Data.Sqlite) against one database file, created from the schema file when missing. Only the
// T-SQL that the project's own SQL uses is mapped; stored procedures are SQL bodies held in the
// schema's table StoredProcedures (Name, Parameters, Body) and run with the call's parameters.
// Usage: mono SqlServer.exe --db <file> [--schema <file.sql>] [--listen 127.0.0.1:14330]
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Mono.Data.Sqlite;

namespace SqlServer
{
    static class Program
    {
        internal static string ConnectionString;

        static int Main(string[] args)
        {
            string listen = "127.0.0.1:14330", db = null, schema = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--listen") listen = args[i + 1];
                else if (args[i] == "--db") db = args[i + 1];
                else if (args[i] == "--schema") schema = args[i + 1];
            }
            if (db == null)
            {
                Console.Error.WriteLine("usage: mono SqlServer.exe --db <file> [--schema <file.sql>] [--listen 127.0.0.1:14330]");
                return 2;
            }
            ConnectionString = "Data Source=" + db + ";BinaryGUID=False;Default Timeout=30";
            SqliteFunction.RegisterFunction(typeof(ObjectIdFunction));
            SqliteFunction.RegisterFunction(typeof(ObjectPropertyFunction));
            if (!File.Exists(db))
            {
                if (schema == null) { Console.Error.WriteLine("database file missing and no --schema given"); return 2; }
                using (var c = new SqliteConnection(ConnectionString))
                {
                    c.Open();
                    using (var cmd = new SqliteCommand("PRAGMA journal_mode=WAL;" + File.ReadAllText(schema), c)) cmd.ExecuteNonQuery();
                }
            }
            int colon = listen.LastIndexOf(':');
            var listener = new TcpListener(IPAddress.Parse(listen.Substring(0, colon)), int.Parse(listen.Substring(colon + 1)));
            listener.Start();
            Console.WriteLine("listening on " + listener.LocalEndpoint);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
            }
        }
    }

    [SqliteFunction(Name = "OBJECT_ID", Arguments = 1, FuncType = FunctionType.Scalar)]
    class ObjectIdFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            if (args[0] == null || args[0] is DBNull) return null;
            string name = args[0].ToString().Replace("[", "").Replace("]", "");
            return name.Substring(name.LastIndexOf('.') + 1).ToLowerInvariant();
        }
    }

    // OBJECTPROPERTY(id, 'IsTable') is read as OBJECTPROPERTY(xtype, 'IsTable') over the sysobjects view.
    [SqliteFunction(Name = "OBJECTPROPERTY", Arguments = 2, FuncType = FunctionType.Scalar)]
    class ObjectPropertyFunction : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            string xtype = Convert.ToString(args[0]), prop = Convert.ToString(args[1]).ToLowerInvariant();
            string want = prop == "istable" || prop == "isusertable" ? "U" : prop == "isview" ? "V"
                : prop == "isprocedure" ? "P" : prop == "istrigger" ? "TR" : null;
            return want == null ? (object)null : (xtype == want ? 1 : 0);
        }
    }

    class Session
    {
        readonly TcpClient client;
        Stream net;
        SqliteConnection db;
        int packetSize = 4096;
        readonly MemoryStream output = new MemoryStream();
        BinaryWriter w;

        public Session(TcpClient client) { this.client = client; w = new BinaryWriter(output); }

        public void Run()
        {
            try
            {
                net = client.GetStream();
                db = new SqliteConnection(Program.ConnectionString);
                db.Open();
                using (var cmd = new SqliteCommand(
                    "CREATE TEMP VIEW sysobjects AS SELECT lower(name) AS id, name, CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'TR' END AS xtype " +
                    "FROM main.sqlite_master WHERE type IN ('table','view','trigger') UNION ALL SELECT lower(Name), Name, 'P' FROM main.StoredProcedures;" +
                    "CREATE TEMP VIEW syscolumns AS SELECT lower(m.name) AS id, p.name COLLATE NOCASE AS name FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type IN ('table','view');", db))
                    cmd.ExecuteNonQuery();
                byte type;
                byte[] m;
                while ((m = ReadMessage(out type)) != null)
                {
                    output.SetLength(0);
                    switch (type)
                    {
                        case 0x12: PreLogin(); break;
                        case 0x10: Login(m); break;
                        case 0x01: Batch(m); break;
                        case 0x03: Rpc(m); break;
                        case 0x06: Done(0xFD, 0x20, 0); break;
                        default: Error("Unsupported TDS request " + type); Done(0xFD, 0x02, 0); break;
                    }
                    Send(0x04);
                }
            }
            catch (IOException) { }
            catch (Exception e) { Console.Error.WriteLine(e); }
            finally { if (db != null) db.Dispose(); client.Close(); }
        }

        // ---- packets
        byte[] ReadMessage(out byte type)
        {
            var msg = new MemoryStream();
            var h = new byte[8];
            type = 0;
            while (true)
            {
                if (!ReadFull(h, 8)) return null;
                type = h[0];
                int len = (h[2] << 8) | h[3];
                var body = new byte[len - 8];
                if (!ReadFull(body, body.Length)) return null;
                msg.Write(body, 0, body.Length);
                if ((h[1] & 1) != 0) return msg.ToArray();
            }
        }

        bool ReadFull(byte[] b, int n)
        {
            for (int got = 0, r; got < n; got += r)
                if ((r = net.Read(b, got, n - got)) <= 0) return false;
            return true;
        }

        void Send(byte type)
        {
            byte[] data = output.ToArray();
            int chunk = packetSize - 8, id = 1, pos = 0;
            do
            {
                int n = Math.Min(chunk, data.Length - pos);
                bool last = pos + n >= data.Length;
                var p = new byte[n + 8];
                p[0] = type; p[1] = (byte)(last ? 1 : 0); p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8); p[6] = (byte)id++;
                Buffer.BlockCopy(data, pos, p, 8, n);
                net.Write(p, 0, p.Length);
                pos += n;
            } while (pos < data.Length);
        }

        // ---- login
        void PreLogin()
        {
            // VERSION, ENCRYPTION = not supported, INSTOPT, THREADID, MARS off
            byte[] opts = { 0, 1, 2, 3, 4 };
            byte[] lens = { 6, 1, 1, 0, 1 };
            int offset = opts.Length * 5 + 1;
            foreach (var i in new[] { 0, 1, 2, 3, 4 })
            {
                w.Write(opts[i]); w.Write((byte)(offset >> 8)); w.Write((byte)offset); w.Write((byte)0); w.Write(lens[i]);
                offset += lens[i];
            }
            w.Write((byte)0xFF);
            w.Write(new byte[] { 11, 0, 0x0C, 0x38, 0, 0 });
            w.Write((byte)2); w.Write((byte)0); w.Write((byte)0);
        }

        void Login(byte[] m)
        {
            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
            int dbOffset = BitConverter.ToUInt16(m, 68), dbLen = BitConverter.ToUInt16(m, 70);
            string database = dbLen > 0 ? Encoding.Unicode.GetString(m, dbOffset, dbLen * 2) : "master";
            EnvChange(1, database, "master");
            // collation Latin1_General_CI_AS
            w.Write((byte)0xE3); w.Write((ushort)8); w.Write((byte)7); w.Write((byte)5);
            w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); w.Write((byte)0);
            string prog = "SQLite stand-in";
            w.Write((byte)0xAD); w.Write((ushort)(1 + 4 + 1 + prog.Length * 2 + 4));
            w.Write((byte)1); w.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(prog); w.Write(new byte[] { 11, 0, 0x0C, 0x38 });
            EnvChange(4, packetSize.ToString(), "4096");
            Done(0xFD, 0, 0);
        }

        void EnvChange(byte type, string now, string old)
        {
            w.Write((byte)0xE3); w.Write((ushort)(3 + (now.Length + old.Length) * 2));
            w.Write(type); BVarChar(now); BVarChar(old);
        }

        // ---- requests
        void Batch(byte[] m)
        {
            int headers = BitConverter.ToInt32(m, 0);
            bool ok = Execute(Encoding.Unicode.GetString(m, headers, m.Length - headers), new Dictionary<string, object>(), false);
            Done(0xFD, ok ? 0 : 2, 0);
        }

        void Rpc(byte[] m)
        {
            int pos = BitConverter.ToInt32(m, 0);
            int nameLen = BitConverter.ToUInt16(m, pos); pos += 2;
            string name;
            if (nameLen == 0xFFFF) { name = BitConverter.ToUInt16(m, pos) == 10 ? "sp_executesql" : "#" + BitConverter.ToUInt16(m, pos); pos += 2; }
            else { name = Encoding.Unicode.GetString(m, pos, nameLen * 2); pos += nameLen * 2; }
            pos += 2; // option flags
            var names = new List<string>();
            var values = new List<object>();
            string missing = null;
            while (pos < m.Length && m[pos] != 0xFF && m[pos] != 0x80)
            {
                int l = m[pos++];
                names.Add(Encoding.Unicode.GetString(m, pos, l * 2)); pos += l * 2;
                if ((m[pos++] & 2) != 0 && missing == null) missing = names[names.Count - 1]; // status flags: 2 = default (SqlClient's null value)
                values.Add(ReadValue(m, ref pos));
            }
            bool ok;
            if (missing != null)
            {
                bool text = name == "sp_executesql";
                Error((text ? "The parameterized query" : "Procedure or function '" + name + "'") + " expects the parameter '" + missing + "', which was not supplied.", text ? 8178 : 201);
                w.Write((byte)0x79); w.Write(1);
                Done(0xFE, 2, 0);
                return;
            }
            if (name == "sp_executesql")
            {
                var prms = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                for (int i = 2; i < names.Count; i++) prms[Key(names[i])] = values[i];
                ok = Execute(Convert.ToString(values[0]), prms, true);
                w.Write((byte)0x79); w.Write(ok ? 0 : 1);
                Done(0xFE, ok ? 0 : 2, 0);
            }
            else ok = RunProcedure(name, names, values, false);
        }

        static string Key(string name) { return name.TrimStart('@', ':', '$'); }

        bool RunProcedure(string name, List<string> names, List<object> values, bool more)
        {
            name = name.Replace("[", "").Replace("]", "");
            name = name.Substring(name.LastIndexOf('.') + 1);
            string declared = null, body = null;
            using (var cmd = new SqliteCommand("SELECT Parameters, Body FROM StoredProcedures WHERE Name = @n COLLATE NOCASE", db))
            {
                cmd.Parameters.Add(new SqliteParameter("@n", name));
                using (var r = cmd.ExecuteReader())
                    if (r.Read()) { declared = r.IsDBNull(0) ? "" : r.GetString(0); body = r.GetString(1); }
            }
            bool ok;
            if (body == null)
            {
                Error("Could not find stored procedure '" + name + "'.", 2812);
                ok = false;
            }
            else
            {
                var order = declared.Split(new[] { ',', ' ' }, StringSplitOptions.RemoveEmptyEntries);
                var prms = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < names.Count; i++)
                    prms[names[i] == "" && i < order.Length ? Key(order[i]) : Key(names[i])] = values[i];
                ok = Execute(body, prms, true, true);
            }
            w.Write((byte)0x79); w.Write(ok ? 0 : 1);
            Done(0xFE, (ok ? 0 : 2) | (more ? 1 : 0), 0);
            return ok;
        }

        // ---- SQL
        static readonly Regex Exec = new Regex(@"^\s*EXEC(?:UTE)?\s+([\w\[\]\.]+)\s*(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        static readonly Regex CreateProc = new Regex(@"^\s*CREATE\s+PROC(?:EDURE)?\s+([\w\[\]\.]+)(.*?)\bAS\b(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        static readonly Regex ParamRef = new Regex(@"(?<![\w@])[@:$][A-Za-z_]\w*");

        bool Execute(string sql, Dictionary<string, object> prms, bool inProc, bool body = false)
        {
            byte done = (byte)(inProc ? 0xFF : 0xFD);
            foreach (string stmt in Split(sql))
            {
                // a batch or sp_executesql text may only use the parameters it was sent
                foreach (Match p in ParamRef.Matches(Regex.Replace(stmt, "'[^']*'", "''")))
                    if (!body && p.Value[0] == '@' && !prms.ContainsKey(Key(p.Value)) && !CreateProc.IsMatch(stmt))
                    {
                        Error("Must declare the scalar variable \"" + p.Value + "\".", 137);
                        return false;
                    }
                var exec = Exec.Match(stmt);
                if (exec.Success)
                {
                    var names = new List<string>();
                    var values = new List<object>();
                    foreach (string arg in exec.Groups[2].Value.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        string[] kv = arg.Split('=');
                        string v = kv[kv.Length - 1].Trim();
                        names.Add(kv.Length > 1 ? kv[0].Trim() : "");
                        values.Add(v.StartsWith("@") ? Lookup(prms, v) : v.Trim('\''));
                    }
                    if (!RunProcedure(exec.Groups[1].Value, names, values, true)) return false;
                    continue;
                }
                try
                {
                    var create = CreateProc.Match(stmt);
                    if (create.Success) { CreateProcedure(create); Done(done, 0, 0); continue; }
                    string text = Translate(stmt);
                    using (var cmd = new SqliteCommand(text, db))
                    {
                        foreach (Match p in ParamRef.Matches(Regex.Replace(text, "'[^']*'", "''")))
                            if (!cmd.Parameters.Contains(p.Value))
                                cmd.Parameters.Add(new SqliteParameter(p.Value, Lookup(prms, p.Value)));
                        long before = TotalChanges();
                        using (var r = cmd.ExecuteReader())
                            if (r.FieldCount > 0) { SendResult(r, done); continue; }
                        // rows changed, counting those that INSTEAD OF triggers change for a view
                        Done(done, 0x11, TotalChanges() - before);
                    }
                }
                catch (Exception e)
                {
                    Error(e.Message);
                    return false;
                }
            }
            return true;
        }

        // CREATE PROCEDURE name @a type, ... AS body: kept as a row of StoredProcedures.
        void CreateProcedure(Match create)
        {
            string name = create.Groups[1].Value.Replace("[", "").Replace("]", "");
            var declared = new List<string>();
            foreach (Match p in ParamRef.Matches(create.Groups[2].Value)) declared.Add(p.Value);
            using (var cmd = new SqliteCommand("INSERT INTO StoredProcedures (Name, Parameters, Body) VALUES (@n, @p, @b)", db))
            {
                cmd.Parameters.Add(new SqliteParameter("@n", name.Substring(name.LastIndexOf('.') + 1)));
                cmd.Parameters.Add(new SqliteParameter("@p", string.Join(", ", declared)));
                cmd.Parameters.Add(new SqliteParameter("@b", create.Groups[3].Value.Trim()));
                cmd.ExecuteNonQuery();
            }
        }

        long TotalChanges()
        {
            using (var cmd = new SqliteCommand("SELECT total_changes()", db)) return Convert.ToInt64(cmd.ExecuteScalar());
        }

        static object Lookup(Dictionary<string, object> prms, string name)
        {
            object v;
            return prms.TryGetValue(Key(name), out v) && v != null ? v : DBNull.Value;
        }

        // Statements end at ';' or, after INSERT ... VALUES (...), UPDATE or DELETE, before a SELECT.
        static IEnumerable<string> Split(string sql)
        {
            var cur = new StringBuilder();
            int depth = 0;
            char quote = '\0';
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (quote != '\0') { if (c == quote) quote = '\0'; cur.Append(c); continue; }
                if (c == '\'' || c == '"') quote = c;
                else if (c == '[') quote = ']';
                else if (c == '(') depth++;
                else if (c == ')') depth--;
                else if (c == ';' && depth == 0)
                {
                    if (cur.ToString().Trim().Length > 0) yield return cur.ToString();
                    cur.Clear();
                    continue;
                }
                else if (depth == 0 && (i == 0 || !char.IsLetterOrDigit(sql[i - 1]) && sql[i - 1] != '_')
                    && string.Compare(sql, i, "SELECT", 0, 6, StringComparison.OrdinalIgnoreCase) == 0
                    && Regex.IsMatch(cur.ToString(), @"^\s*(INSERT\b.*\bVALUES\s*\(.*\)|UPDATE\b.*|DELETE\b.*)\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline))
                {
                    yield return cur.ToString();
                    cur.Clear();
                }
                cur.Append(c);
            }
            if (cur.ToString().Trim().Length > 0) yield return cur.ToString();
        }

        static string Translate(string sql)
        {
            sql = Regex.Replace(sql, @"@@IDENTITY|SCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bGETDATE\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f','now','localtime')", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", RegexOptions.IgnoreCase); // with PRIMARY KEY, the rowid
            sql = Regex.Replace(sql, @"\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"(\[dbo\]|\bdbo)\s*\.\s*", "", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"(?<![\w'])N'", "'");
            sql = Regex.Replace(sql, @"\bOBJECTPROPERTY\s*\(\s*id\s*,", "OBJECTPROPERTY(xtype,", RegexOptions.IgnoreCase);
            var top = Regex.Match(sql, @"^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+|@\w+)\s*\)?", RegexOptions.IgnoreCase);
            if (top.Success) sql = top.Groups[1].Value + sql.Substring(top.Length) + " LIMIT " + top.Groups[2].Value;
            return sql;
        }

        // ---- results
        enum Kind { Null, Int, Bit, Float, Real, Money, Date, Guid, Text, Binary }

        void SendResult(SqliteDataReader r, byte done)
        {
            int n = r.FieldCount;
            var rows = new List<object[]>();
            while (r.Read())
            {
                var row = new object[n];
                for (int i = 0; i < n; i++)
                {
                    try { row[i] = r.GetValue(i); }
                    catch (Exception) { row[i] = r.GetString(i); }
                    if (row[i] is DBNull) row[i] = null;
                }
                rows.Add(row);
            }
            var kinds = new Kind[n];
            var wide = new bool[n];
            for (int i = 0; i < n; i++)
            {
                wide[i] = r.GetDataTypeName(i).ToUpperInvariant().Contains("BIGINT");
                foreach (var row in rows)
                {
                    if (row[i] == null) continue;
                    Kind k = KindOf(row[i]);
                    if (k == Kind.Int && Convert.ToInt64(row[i]) != (int)Convert.ToInt64(row[i])) wide[i] = true;
                    kinds[i] = kinds[i] == Kind.Null || kinds[i] == k ? k : Kind.Text;
                }
            }
            w.Write((byte)0x81); w.Write((ushort)n);
            for (int i = 0; i < n; i++)
            {
                w.Write(0); w.Write((ushort)9); // nullable, updatable
                switch (kinds[i])
                {
                    case Kind.Int: w.Write((byte)0x26); w.Write((byte)(wide[i] ? 8 : 4)); break;
                    case Kind.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
                    case Kind.Float: w.Write((byte)0x6D); w.Write((byte)8); break;
                    case Kind.Real: w.Write((byte)0x6D); w.Write((byte)4); break;
                    case Kind.Money: w.Write((byte)0x6E); w.Write((byte)8); break;
                    case Kind.Date: w.Write((byte)0x6F); w.Write((byte)8); break;
                    case Kind.Guid: w.Write((byte)0x24); w.Write((byte)16); break;
                    case Kind.Binary: w.Write((byte)0xA5); w.Write((ushort)0xFFFF); break;
                    default: w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); break;
                }
                string name = r.GetName(i);
                BVarChar(Regex.IsMatch(name, @"^[\w ]+$") ? name : "");
            }
            foreach (var row in rows)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < n; i++) WriteValue(kinds[i], wide[i], row[i]);
            }
            Done(done, 0x11, rows.Count);
        }

        static Kind KindOf(object v)
        {
            if (v is long || v is int || v is short || v is byte) return Kind.Int;
            if (v is bool) return Kind.Bit;
            if (v is double) return Kind.Float;
            if (v is float) return Kind.Real;
            if (v is decimal) return Kind.Money;
            if (v is DateTime) return Kind.Date;
            if (v is Guid) return Kind.Guid;
            if (v is byte[]) return Kind.Binary;
            return Kind.Text;
        }

        void WriteValue(Kind kind, bool wide, object v)
        {
            if (kind == Kind.Text || kind == Kind.Binary || kind == Kind.Null)
            {
                if (v == null) { w.Write(ulong.MaxValue); return; }
                byte[] b = kind == Kind.Binary ? (byte[])v : Encoding.Unicode.GetBytes(v is DateTime ? ((DateTime)v).ToString("yyyy-MM-dd HH:mm:ss.fff") : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                w.Write((ulong)b.Length);
                if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                w.Write(0);
                return;
            }
            if (v == null) { w.Write((byte)0); return; }
            switch (kind)
            {
                case Kind.Int:
                    if (wide) { w.Write((byte)8); w.Write(Convert.ToInt64(v)); } else { w.Write((byte)4); w.Write(Convert.ToInt32(v)); }
                    break;
                case Kind.Bit: w.Write((byte)1); w.Write((byte)((bool)v ? 1 : 0)); break;
                case Kind.Float: w.Write((byte)8); w.Write((double)v); break;
                case Kind.Real: w.Write((byte)4); w.Write((float)v); break;
                case Kind.Money:
                    long money = (long)decimal.Round((decimal)v * 10000m);
                    w.Write((byte)8); w.Write((int)(money >> 32)); w.Write((uint)money);
                    break;
                case Kind.Date:
                    var d = (DateTime)v;
                    w.Write((byte)8); w.Write((d.Date - new DateTime(1900, 1, 1)).Days); w.Write((uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3));
                    break;
                case Kind.Guid: w.Write((byte)16); w.Write(((Guid)v).ToByteArray()); break;
            }
        }

        // ---- parameter values (TYPE_INFO followed by the value)
        static object ReadValue(byte[] m, ref int pos)
        {
            byte type = m[pos++];
            switch (type)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24:
                    {
                        pos++; // max length
                        int len = m[pos++];
                        int at = pos;
                        pos += len;
                        if (len == 0) return null;
                        switch (type)
                        {
                            case 0x26: return len == 1 ? m[at] : len == 2 ? BitConverter.ToInt16(m, at) : len == 4 ? BitConverter.ToInt32(m, at) : (object)BitConverter.ToInt64(m, at);
                            case 0x68: return m[at] != 0;
                            case 0x6D: return len == 4 ? BitConverter.ToSingle(m, at) : BitConverter.ToDouble(m, at);
                            case 0x6E: return len == 4 ? BitConverter.ToInt32(m, at) / 10000m : (((long)BitConverter.ToInt32(m, at) << 32) | BitConverter.ToUInt32(m, at + 4)) / 10000m;
                            case 0x6F:
                                return len == 4 ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, at)).AddMinutes(BitConverter.ToUInt16(m, at + 2))
                                    : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) / 0.3));
                            default: var g = new byte[16]; Buffer.BlockCopy(m, at, g, 0, 16); return new Guid(g);
                        }
                    }
                case 0x6A: case 0x6C:
                    {
                        pos += 2; // max length, precision
                        int scale = m[pos++], len = m[pos++], at = pos;
                        pos += len;
                        if (len == 0) return null;
                        var bits = new int[3];
                        for (int i = 0; i < 3 && 1 + i * 4 < len; i++) bits[i] = BitConverter.ToInt32(m, at + 1 + i * 4);
                        return new decimal(bits[0], bits[1], bits[2], m[at] == 0, (byte)scale);
                    }
                case 0x28: case 0x2A:
                    {
                        int scale = type == 0x2A ? m[pos++] : 0, len = m[pos++], at = pos;
                        pos += len;
                        if (len == 0) return null;
                        int tlen = len - 3;
                        long units = 0;
                        for (int i = tlen - 1; i >= 0; i--) units = (units << 8) | m[at + i];
                        int days = m[at + tlen] | (m[at + tlen + 1] << 8) | (m[at + tlen + 2] << 16);
                        return new DateTime(1, 1, 1).AddDays(days).AddTicks(units * (long)Math.Pow(10, 7 - scale));
                    }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                    {
                        int max = BitConverter.ToUInt16(m, pos); pos += 2;
                        bool text = type != 0xA5 && type != 0xAD;
                        if (text) pos += 5; // collation
                        byte[] b;
                        if (max == 0xFFFF)
                        {
                            ulong total = BitConverter.ToUInt64(m, pos); pos += 8;
                            if (total == ulong.MaxValue) return null;
                            var ms = new MemoryStream();
                            for (int chunk; (chunk = BitConverter.ToInt32(m, pos)) != 0; pos += chunk) { pos += 4; ms.Write(m, pos, chunk); }
                            pos += 4;
                            b = ms.ToArray();
                        }
                        else
                        {
                            int len = BitConverter.ToUInt16(m, pos); pos += 2;
                            if (len == 0xFFFF) return null;
                            b = new byte[len]; Buffer.BlockCopy(m, pos, b, 0, len); pos += len;
                        }
                        return !text ? (object)b : type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(b) : Encoding.Default.GetString(b);
                    }
                case 0x22: case 0x23: case 0x63:
                    {
                        pos += 4; // max length
                        if (type != 0x22) pos += 5;
                        int len = BitConverter.ToInt32(m, pos); pos += 4;
                        if (len == -1) return null;
                        var b = new byte[len]; Buffer.BlockCopy(m, pos, b, 0, len); pos += len;
                        return type == 0x22 ? (object)b : type == 0x63 ? Encoding.Unicode.GetString(b) : Encoding.Default.GetString(b);
                    }
                default: throw new NotSupportedException("TDS parameter type 0x" + type.ToString("X2"));
            }
        }

        // ---- tokens
        void BVarChar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

        void Done(byte token, int status, long count)
        {
            w.Write(token); w.Write((ushort)status); w.Write((ushort)0); w.Write(count);
        }

        void Error(string message, int number = 50000)
        {
            string server = "SqlServer stand-in";
            w.Write((byte)0xAA);
            w.Write((ushort)(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4));
            w.Write(number); w.Write((byte)1); w.Write((byte)16);
            w.Write((ushort)message.Length); w.Write(Encoding.Unicode.GetBytes(message));
            BVarChar(server); w.Write((byte)0); w.Write(1);
        }
    }
}
