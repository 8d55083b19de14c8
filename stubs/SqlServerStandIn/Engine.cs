// Stand-in for SQL Server, written for this project: the SQLite side. One SqliteConnection for the whole
// server (main = in-memory), every database file in the data folder ATTACHed under its own name, statements
// of all clients run one at a time under Gate, transactions mapped to named savepoints.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    /// <summary>What the engine keeps per client connection.</summary>
    sealed class SessionState
    {
        public int Spid;
        public string LoginDb = "master", Db = "master";
        public long? LastIdentity;
        public Tran Tran;
    }

    sealed class Tran { public long Id; public bool Committed, Lost; }

    /// <summary>The outcome of one statement: a result set (Names/Types/Rows) and/or a row count.</summary>
    sealed class StatementResult
    {
        public string[] Names; public ColType[] Types; public List<object[]> Rows;
        public long Count; public bool HasCount; public ushort CurCmd;
    }

    sealed class Engine : IDisposable
    {
        public readonly object Gate = new object();
        [ThreadStatic] internal static SessionState Current;
        readonly string folder;
        /// <summary>
        /// All sessions run on this one connection, so one session sees another's uncommitted
        /// changes and a rollback can undo work of other sessions; SQL Server keeps each connection
        /// separate and, under its default READ COMMITTED, never shows uncommitted rows.
        /// </summary>
        readonly SqliteConnection conn;
        readonly Dictionary<string, string> dbs = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, Dictionary<string, string>> schema = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, bool> identity = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        readonly List<Tran> trans = new List<Tran>();
        long nextTran = 1;
        static readonly string[] SystemDbs = { "master", "tempdb", "model", "msdb" };

        public Engine(string dataFolder)
        {
            folder = Path.GetFullPath(dataFolder);
            Directory.CreateDirectory(folder);
            TsqlFunctions.Register();
            // Statements in master, tempdb, model or msdb all go to this in-memory main database,
            // so what they create is shared among the four and lost on disposal, whereas SQL
            // Server keeps them as separate databases.
            conn = new SqliteConnection("Data Source=:memory:;Version=3");
            conn.Open();
            foreach (var f in Directory.GetFiles(folder, "*.db").OrderBy(f => f, StringComparer.Ordinal))
                Attach(Path.GetFileNameWithoutExtension(f));
        }

        public static bool IsSystemDb(string name) => SystemDbs.Contains(name, StringComparer.OrdinalIgnoreCase);
        static string Quote(string name) => "[" + name.Replace("]", "]]") + "]";

        void Exec(string sql)
        {
            using (var cmd = new SqliteCommand(sql, conn)) cmd.ExecuteNonQuery();
        }

        object Scalar(string sql, string p = null)
        {
            using (var cmd = new SqliteCommand(sql, conn))
            {
                if (p != null) cmd.Parameters.Add(new SqliteParameter("@p", p));
                return cmd.ExecuteScalar();
            }
        }

        void Attach(string name)
        {
            string path = Path.Combine(folder, name + ".db");
            Exec("ATTACH DATABASE '" + path.Replace("'", "''") + "' AS " + Quote(name));
            Exec("PRAGMA " + Quote(name) + ".journal_mode=WAL");
            Exec("PRAGMA " + Quote(name) + ".synchronous=NORMAL");
            dbs[name] = path;
        }

        public bool HasDatabase(string name) => dbs.ContainsKey(name);
        public string CanonicalDbName(string name) => dbs.Keys.FirstOrDefault(k => k.Equals(name, StringComparison.OrdinalIgnoreCase)) ?? name;

        /// <summary>Declared column types of a table (cached until the next DDL), null if there is no such table.</summary>
        Dictionary<string, string> TableColumns(string db, string table)
        {
            string key = (db ?? "") + "|" + table;
            if (schema.TryGetValue(key, out var cols)) return cols;
            if (db != null && !dbs.ContainsKey(db) && !IsSystemDb(db)) return null;
            cols = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            using (var cmd = new SqliteCommand("PRAGMA " + (db == null || IsSystemDb(db) ? "" : Quote(db) + ".") + "table_info(" + Quote(table) + ")", conn))
            using (var rd = cmd.ExecuteReader())
                while (rd.Read()) cols[Convert.ToString(rd[1])] = Convert.ToString(rd[2]);
            return schema[key] = cols.Count == 0 ? null : cols;
        }

        bool HasIdentity(string db, string table)
        {
            string key = (db ?? "") + "|" + table;
            if (!identity.TryGetValue(key, out var has))
            {
                string master = db == null || IsSystemDb(db) ? "sqlite_master" : Quote(db) + ".sqlite_master";
                var sql = Scalar("SELECT sql FROM " + master + " WHERE type='table' AND name=@p COLLATE NOCASE", table) as string;
                identity[key] = has = sql != null && sql.IndexOf("AUTOINCREMENT", StringComparison.OrdinalIgnoreCase) >= 0;
            }
            return has;
        }

        /// <summary>Runs one statement of a batch for a session (the caller holds Gate).</summary>
        public StatementResult Run(SessionState s, List<Tok> toks, Dictionary<string, object> prms)
        {
            Current = s;
            var first = toks[0];
            string second = toks.Count > 1 ? toks[1].Text.ToUpperInvariant() : "";
            if (first.Is("CREATE") && second == "DATABASE" && toks.Count > 2)
                return CreateDatabase(toks[2].Name);
            if (first.Is("SET")) return new StatementResult();   // session options (NOCOUNT, ANSI_NULLS, ...) are accepted and ignored
            // Every EXEC fails with error 2812 here, whereas SQL Server runs the named stored
            // procedure when it exists.
            if (first.Is("EXEC") || first.Is("EXECUTE"))
                throw new SqlError(2812, "Could not find stored procedure '" + (toks.Count > 1 ? toks[1].Name : "") + "'.");
            // BEGIN, COMMIT, ROLLBACK and SAVE written in the SQL text are rejected here, whereas
            // SQL Server runs them; only the client API reaches Begin, End and SavePoint.
            if (first.Is("BEGIN") || first.Is("COMMIT") || first.Is("ROLLBACK") || first.Is("SAVE"))
                throw new SqlError(50000, "Transaction statements in SQL text are not supported by the stand-in; use SqlConnection.BeginTransaction.");

            var ctx = new RewriteContext
            {
                Db = IsSystemDb(s.Db) ? null : s.Db, Columns = TableColumns, TranCount = s.Tran == null ? 0 : 1, Spid = s.Spid,
                Params = new Dictionary<string, object>(prms, StringComparer.OrdinalIgnoreCase)
            };
            var rw = Rewriter.Rewrite(toks, ctx);
            var result = new StatementResult();
            using (var cmd = new SqliteCommand(rw.Sql, conn))
            {
                foreach (var p in rw.ParamNames) cmd.Parameters.Add(new SqliteParameter(p, ctx.Params[p]));
                using (var rd = cmd.ExecuteReader())
                {
                    if (rd.FieldCount > 0) ReadResult(rd, rw, result);
                    rd.Close();
                    if (rw.Verb == "INSERT" || rw.Verb == "UPDATE" || rw.Verb == "DELETE")
                    {
                        result.HasCount = true;
                        result.Count = rd.RecordsAffected;
                        result.CurCmd = rw.Verb == "INSERT" ? (ushort)0xC3 : rw.Verb == "DELETE" ? (ushort)0xC4 : (ushort)0xC5;
                    }
                }
            }
            if (rw.Verb == "INSERT" && result.Count > 0 && rw.Tables.Count > 0 && HasIdentity(rw.Tables[0].Key, rw.Tables[0].Value))
                s.LastIdentity = (long)Scalar("SELECT last_insert_rowid()");
            if (first.Is("CREATE") || first.Is("DROP") || first.Is("ALTER")) { schema.Clear(); identity.Clear(); }
            return result;
        }

        void ReadResult(SqliteDataReader rd, Rewritten rw, StatementResult result)
        {
            int n = rd.FieldCount;
            IntPtr stmt = Native.Statement(rd);
            var decl = new string[n];
            var names = new string[n];
            for (int i = 0; i < n; i++) { decl[i] = Native.DeclType(stmt, i); names[i] = rd.GetName(i); }
            var rows = new List<object[]>();
            while (rd.Read())
            {
                var row = new object[n];
                for (int i = 0; i < n; i++) row[i] = Native.Value(stmt, i);
                rows.Add(row);
            }
            var items = rw.SelectItems != null && rw.SelectItems.Count == n && rw.SelectItems.All(it => it.Count > 0 && !it[it.Count - 1].IsSym("*"))
                ? rw.SelectItems : null;
            var types = new ColType[n];
            for (int i = 0; i < n; i++)
            {
                var raw = rows.Select(r => r[i]).ToList();
                // A column takes its declared type only when every returned value fits it, and is
                // otherwise inferred from the values. The reported type can therefore change with
                // the rows returned, whereas SQL Server describes a column from the statement
                // alone.
                var ct = Values.FromDecl(decl[i]) ?? (items == null ? null : ExpressionType(items[i], rw));
                if (ct != null && ct.T == ST.Int && !raw.All(v => Values.TryConvert(ct, v, out _))) ct = new ColType(ST.Int, 8);
                if (ct == null || !raw.All(v => Values.TryConvert(ct, v, out _))) ct = Values.Infer(raw);
                foreach (var r in rows) { Values.TryConvert(ct, r[i], out var v); r[i] = v; }
                if ((ct.T == ST.NVarChar || ct.T == ST.VarBinary) && ct.Size > 0)
                {
                    int max = rows.Select(r => r[i] is string str ? str.Length : r[i] is byte[] b ? b.Length : 0).DefaultIfEmpty(0).Max();
                    if (max > ct.Size) ct = new ColType(ct.T, max > (ct.T == ST.NVarChar ? 4000 : 8000) ? -1 : max);
                }
                types[i] = ct;
                if (items != null && !Aliased(items[i]) && !items[i].All(x => x.IsName || x.IsSym("."))) names[i] = "";   // SQL Server leaves expressions unnamed
            }
            result.Names = names; result.Types = types; result.Rows = rows; result.Count = rows.Count;
            result.HasCount = true; result.CurCmd = 0xC1;
        }

        static bool Aliased(List<Tok> it)
        {
            if (it.Count < 2) return false;
            Tok last = it[it.Count - 1], before = it[it.Count - 2];
            return before.Is("AS") || ((last.IsName || last.Kind == TK.Str) && !before.IsSym(".") && !(before.Kind == TK.Sym && before.Text != ")"));
        }

        static readonly HashSet<string> PassThrough = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "SUM", "MIN", "MAX", "ABS", "ROUND", "ifnull", "coalesce" };

        /// <summary>The SQL Server type of an expression column where it follows from the statement: SCOPE_IDENTITY() is
        /// numeric(38,0), COUNT is int, and SUM/MIN/MAX/ISNULL/arithmetic over declared columns keep their type
        /// (decimals widen to precision 38).</summary>
        ColType ExpressionType(List<Tok> item, Rewritten rw)
        {
            var it = Aliased(item) ? item.Take(item.Count - (item[item.Count - 2].Is("AS") ? 2 : 1)).ToList() : item;
            if (it.Any(x => x.Is("scope_identity") || x.Text.StartsWith("scope_identity", StringComparison.OrdinalIgnoreCase))) return ColType.Dec(38, 0);
            if (it.Count > 0 && (it[0].Is("COUNT"))) return new ColType(ST.Int, 4);
            var types = new List<ColType>();
            bool arithmetic = false;
            for (int k = 0; k < it.Count; k++)
            {
                var x = it[k];
                if (x.Kind == TK.Word && PassThrough.Contains(x.Text) && k + 1 < it.Count && it[k + 1].IsSym("(")) continue;
                if (x.IsName && k + 1 < it.Count && it[k + 1].IsSym(".")) continue;   // table alias of a column reference
                if (x.IsName)
                {
                    string decl = rw.Tables.Select(t => TableColumns(t.Key, t.Value)).Where(c => c != null && c.ContainsKey(x.Name)).Select(c => c[x.Name]).FirstOrDefault();
                    var ct = Values.FromDecl(decl);
                    if (ct == null) return null;
                    types.Add(ct);
                }
                else if (x.Kind == TK.Sym && "+-*/".Contains(x.Text)) arithmetic = true;
                else if (!(x.Kind == TK.Num || x.IsSym("(") || x.IsSym(")") || x.IsSym(".") || x.IsSym(","))) return null;
            }
            if (types.Count == 0) return null;
            if (types.All(t => t.T == ST.Int || t.T == ST.Decimal || t.T == ST.Bit))
                return types.Any(t => t.T == ST.Decimal) ? ColType.Dec(38, types.Max(t => t.Scale)) : new ColType(ST.Int, types.Max(t => t.T == ST.Int ? t.Size : 4));
            if (types.Any(t => t.T == ST.Float) && types.All(t => t.T == ST.Float || t.T == ST.Int || t.T == ST.Decimal)) return new ColType(ST.Float, 8);
            if (arithmetic || types.Any(t => t.T != types[0].T)) return null;
            return types[0].T == ST.NVarChar ? new ColType(ST.NVarChar, types.Max(t => t.Size < 0 ? 4001 : t.Size) > 4000 ? -1 : types.Max(t => t.Size)) : types[0];
        }

        StatementResult CreateDatabase(string name)
        {
            // Only names of 1 to 100 letters, digits and underscores that do not start with a
            // digit are accepted, whereas SQL Server also takes other delimited names of up to 128
            // characters.
            if (!Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]{0,99}$"))
                throw new SqlError(102, "The stand-in accepts database names of letters, digits and underscores only: '" + name + "'.");
            if (dbs.ContainsKey(name) || IsSystemDb(name) || File.Exists(Path.Combine(folder, name + ".db")))
                throw new SqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
            Attach(name);
            schema.Clear(); identity.Clear();
            return new StatementResult();
        }

        // ---- transactions: named savepoints on the one connection (the caller holds Gate) ----

        public long Begin(SessionState s)
        {
            if (s.Tran != null) throw new SqlError(3902, "The stand-in does not support nested transactions.");
            var t = new Tran { Id = nextTran++ };
            Exec("SAVEPOINT tx" + t.Id);
            trans.Add(t);
            s.Tran = t;
            return t.Id;
        }

        /// <summary>Commit: RELEASE (deferred while a later transaction of another client is still open above it).
        /// Rollback: ROLLBACK TO + RELEASE; transactions opened after it are undone with it (marked lost).</summary>
        public void End(SessionState s, bool commit)
        {
            var t = s.Tran;
            if (t == null) throw new SqlError(3903, "The " + (commit ? "COMMIT" : "ROLLBACK") + " TRANSACTION request has no corresponding BEGIN TRANSACTION.");
            s.Tran = null;
            if (t.Lost)
            {
                if (commit) throw new SqlError(3998, "The transaction was undone by the rollback of another connection's earlier transaction (the stand-in runs all transactions on one SQLite connection).");
                return;
            }
            int idx = trans.IndexOf(t);
            if (commit) t.Committed = true;
            else
            {
                Exec("ROLLBACK TO tx" + t.Id);
                Exec("RELEASE tx" + t.Id);
                for (int k = trans.Count - 1; k > idx; k--) { trans[k].Lost = true; trans.RemoveAt(k); }
                trans.RemoveAt(idx);
            }
            while (trans.Count > 0 && trans[trans.Count - 1].Committed)
            {
                Exec("RELEASE tx" + trans[trans.Count - 1].Id);
                trans.RemoveAt(trans.Count - 1);
            }
        }

        /// <summary>SqlTransaction.Save(name) and Rollback(name): a savepoint inside the session's transaction.</summary>
        public void SavePoint(SessionState s, string name, bool rollback)
        {
            if (s.Tran == null || s.Tran.Lost) throw new SqlError(3903, "There is no transaction to save or roll back to.");
            string sp = "u" + s.Tran.Id + "_" + Regex.Replace(name, "[^A-Za-z0-9_]", "_");
            Exec((rollback ? "ROLLBACK TO " : "SAVEPOINT ") + sp);
        }

        public void Dispose()
        {
            lock (Gate) conn.Dispose();
        }
    }
}
