// Stand-in for SQL Server, written for this project: rewrites one T-SQL statement (as the library
// sends it) into SQLite SQL. Only what the library needs: hints, DB..[T] names, current-database
// qualification, TOP -> LIMIT, ISNULL, getdate(), CONVERT, string +, @@ variables, SERVERPROPERTY,
// INFORMATION_SCHEMA, date literals, and the DDL of the schema scripts.
using System;
using System.Collections.Generic;
using System.Linq;

namespace SqlServerStandIn
{
    sealed class RewriteContext
    {
        public string Db;                                             // current database, null for master (= main)
        public Func<string, string, Dictionary<string, string>> Columns; // (db, table) -> column -> declared type
        public Dictionary<string, object> Params = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public int TranCount, Spid;
    }

    sealed class Rewritten
    {
        public string Sql, Verb;
        public List<KeyValuePair<string, string>> Tables = new List<KeyValuePair<string, string>>();
        public List<List<Tok>> SelectItems;                           // top-level select list, null if none
        public List<string> ParamNames = new List<string>();
    }

    static class Rewriter
    {
        public const string Version = "13.0.5026.0";
        /// <summary>
        /// This text has millisecond precision, and SYSDATETIME is rewritten to it as well as
        /// GETDATE. On SQL Server, SYSDATETIME returns a datetime2 value with up to seven
        /// fractional digits.
        /// </summary>
        const string Now = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')";
        const string Today = "(date('now','localtime')||' 00:00:00.000')";
        /// <summary>
        /// Hints in this set are simply removed, so they have no locking effect here; SQLite's own
        /// locking applies instead of the table-level behaviour SQL Server gives NOLOCK, UPDLOCK,
        /// TABLOCKX and the others.
        /// </summary>
        static readonly HashSet<string> Hints = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "NOLOCK", "READCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READUNCOMMITTED", "REPEATABLEREAD", "SERIALIZABLE",
          "PAGLOCK", "TABLOCK", "TABLOCKX", "XLOCK", "NOWAIT", "READPAST" };
        static readonly HashSet<string> TextTypes = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        { "char", "nchar", "varchar", "nvarchar", "text", "ntext", "sysname", "uniqueidentifier" };
        static readonly HashSet<int> DateOnlyStyles = new HashSet<int> { 1, 2, 3, 4, 5, 6, 7, 10, 11, 12, 23, 101, 102, 103, 104, 105, 106, 107, 110, 111, 112 };

        public static Rewritten Rewrite(List<Tok> input, RewriteContext ctx)
        {
            var t = new List<Tok>(input);
            var r = new Rewritten();
            foreach (var x in t)
                if (x.IsSym("?")) throw new SqlError(102, "Incorrect syntax near '?'.");
            RemoveHints(t);
            Names(t, ctx);
            Functions(t, ctx);
            if (t.Count > 2 && t[0].Is("CREATE") && t[1].Is("TABLE")) t = CreateTable(t, ctx, r);
            else if (t.Count > 2 && t[0].Is("CREATE") && t.Take(4).Any(x => x.Is("INDEX"))) t = CreateIndex(t, ctx);
            else
            {
                Qualify(t, ctx, CteNames(t), r.Tables);
                DateValues(t, ctx, r.Tables);
                Concat(t, ctx, r.Tables);
                TopToLimit(t);
            }
            foreach (var x in t)
                if (x.IsParam)
                {
                    if (!ctx.Params.ContainsKey(x.Text)) throw new SqlError(137, "Must declare the scalar variable \"" + x.Text + "\".");
                    if (!r.ParamNames.Contains(x.Text, StringComparer.OrdinalIgnoreCase)) r.ParamNames.Add(x.Text);
                }
            int main = MainVerb(t);
            r.Verb = main < t.Count ? t[main].Text.ToUpperInvariant() : "";
            if (r.Verb == "SELECT") r.SelectItems = SelectList(t, main);
            r.Sql = Lexer.Join(t);
            return r;
        }

        /// <summary>Drops table hints: WITH (NOLOCK), WITH (READCOMMITTED, ROWLOCK), ...</summary>
        static void RemoveHints(List<Tok> t)
        {
            for (int i = 0; i + 3 < t.Count; i++)
            {
                if (!t[i].Is("WITH") || !t[i + 1].IsSym("(")) continue;
                int close = Lexer.Match(t, i + 1);
                bool hints = close > i + 2;
                for (int k = i + 2; k < close; k++)
                    if (!(t[k].IsSym(",") || (t[k].Kind == TK.Word && Hints.Contains(t[k].Text)))) hints = false;
                if (hints) { t.RemoveRange(i, close - i + 1); i--; }
            }
        }

        /// <summary>DB..[T] and DB.dbo.[T] to DB.[T]; dbo.[T] to [T]; DB.INFORMATION_SCHEMA.COLUMNS/TABLES to a sub-query.</summary>
        static void Names(List<Tok> t, RewriteContext ctx)
        {
            for (int i = 0; i < t.Count; i++)
            {
                bool dot1 = i + 1 < t.Count && t[i + 1].IsSym(".");
                if (t[i].IsName && dot1 && i + 3 < t.Count && t[i + 2].IsSym(".") && t[i + 3].IsName) t.RemoveAt(i + 1);
                else if (t[i].IsName && dot1 && i + 4 < t.Count && t[i + 2].IsName && t[i + 2].Name.Equals("dbo", StringComparison.OrdinalIgnoreCase)
                         && t[i + 3].IsSym(".") && t[i + 4].IsName) t.RemoveRange(i + 1, 2);
                else if (t[i].IsName && t[i].Name.Equals("dbo", StringComparison.OrdinalIgnoreCase) && dot1 && i + 2 < t.Count && t[i + 2].IsName
                         && (i == 0 || !t[i - 1].IsSym("."))) t.RemoveRange(i, 2);
                if (t[i].IsName && t[i].Name.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) && i + 2 < t.Count && t[i + 1].IsSym("."))
                {
                    bool qualified = i >= 2 && t[i - 1].IsSym(".") && t[i - 2].IsName;
                    string db = qualified ? t[i - 2].Name : ctx.Db ?? "main";
                    string view = t[i + 2].Name.ToUpperInvariant();
                    int start = qualified ? i - 2 : i;
                    string q = "'" + db.Replace("'", "''") + "'", s = "[" + db.Replace("]", "]]") + "]";
                    string from = " FROM " + s + ".sqlite_master m WHERE m.type='table' AND m.name NOT LIKE 'sqlite[_]%'";
                    string sub;
                    if (view == "COLUMNS")
                        sub = "(SELECT " + q + " AS TABLE_CATALOG,'dbo' AS TABLE_SCHEMA,m.name COLLATE NOCASE AS TABLE_NAME,"
                            + "p.name COLLATE NOCASE AS COLUMN_NAME,p.cid+1 AS ORDINAL_POSITION,CASE lower(p.type) WHEN 'integer' THEN 'int' ELSE "
                            + "lower(trim(CASE WHEN instr(p.type,'(')>0 THEN substr(p.type,1,instr(p.type,'(')-1) ELSE p.type END)) END "
                            + "COLLATE NOCASE AS DATA_TYPE,CASE WHEN p.\"notnull\" THEN 'NO' ELSE 'YES' END AS IS_NULLABLE"
                            + " FROM " + s + ".sqlite_master m JOIN pragma_table_info(m.name," + q + ") p"
                            + " WHERE m.type='table' AND m.name NOT LIKE 'sqlite[_]%')";
                    else if (view == "TABLES")
                        sub = "(SELECT " + q + " AS TABLE_CATALOG,'dbo' AS TABLE_SCHEMA,m.name COLLATE NOCASE AS TABLE_NAME,'BASE TABLE' AS TABLE_TYPE" + from + ")";
                    else throw new SqlError(208, "Invalid object name 'INFORMATION_SCHEMA." + view + "'.");
                    t.RemoveRange(start, i + 3 - start);
                    t.Insert(start, Tok.Raw(sub));
                    i = start;
                }
            }
        }

        static bool IsCall(List<Tok> t, int i, string name) => t[i].Is(name) && i + 1 < t.Count && t[i + 1].IsSym("(");

        static void Functions(List<Tok> t, RewriteContext ctx)
        {
            for (int i = 0; i < t.Count; i++)
            {
                var x = t[i];
                if (IsCall(t, i, "ISNULL")) t[i] = Tok.W("ifnull");
                else if ((IsCall(t, i, "GETDATE") || IsCall(t, i, "SYSDATETIME")) && i + 2 < t.Count && t[i + 2].IsSym(")"))
                { t.RemoveRange(i, 3); t.Insert(i, Tok.Raw(Now)); }
                else if (x.Is("CURRENT_TIMESTAMP")) t[i] = Tok.Raw(Now);
                else if (IsCall(t, i, "CONVERT"))
                {
                    int close = Lexer.Match(t, i + 1);
                    var args = Lexer.SplitCommas(t, i + 2, close);
                    if (args.Count < 2 || args[0].Count == 0) throw new SqlError(102, "Incorrect syntax near 'CONVERT'.");
                    string type = args[0][0].Name.ToLowerInvariant();
                    bool getdate = string.Join("", args[1].Select(a => a.Text)).Equals("getdate()", StringComparison.OrdinalIgnoreCase);
                    int style = args.Count > 2 && args[2].Count == 1 && args[2][0].Kind == TK.Num ? int.Parse(args[2][0].Text) : -1;
                    var repl = new List<Tok>();
                    // The style number is used only to spot a date-only conversion of getdate().
                    // Every other CONVERT becomes a plain CAST with the style dropped. SQL Server
                    // instead formats the value by style, for example giving eight digits with no
                    // separators for style 112.
                    if (getdate && TextTypes.Contains(type) && DateOnlyStyles.Contains(style)) repl.Add(Tok.Raw(Today));
                    else if (Values.IsDateDecl(type) && args[1].Count == 1 && args[1][0].Kind == TK.Str && Values.TryParseDate(args[1][0].Text, out var d))
                        repl.Add(Tok.Str(Values.Canonical(d)));
                    else
                    {
                        repl.Add(Tok.W("CAST")); repl.Add(Tok.S("(")); repl.AddRange(args[1]); repl.Add(Tok.W("AS"));
                        repl.AddRange(args[0]); repl.Add(Tok.S(")"));
                    }
                    t.RemoveRange(i, close - i + 1);
                    t.InsertRange(i, repl);
                    i--;
                }
                else if (IsCall(t, i, "SERVERPROPERTY") && i + 3 < t.Count && t[i + 2].Kind == TK.Str && t[i + 3].IsSym(")"))
                {
                    string v;
                    switch (t[i + 2].Text.ToLowerInvariant())
                    {
                        case "productversion": v = Version; break;
                        case "productlevel": v = "RTM"; break;
                        case "edition": v = "Stand-in for SQL Server (SQLite)"; break;
                        case "productmajorversion": v = Version.Split('.')[0]; break;
                        case "servername": case "machinename": v = "STANDIN"; break;
                        default: v = null; break;
                    }
                    t.RemoveRange(i, 4);
                    t.Insert(i, v == null ? Tok.W("NULL") : Tok.Str(v));
                }
                else if (x.Kind == TK.Word && x.Text.StartsWith("@@"))
                {
                    switch (x.Text.ToUpperInvariant())
                    {
                        case "@@VERSION": t[i] = Tok.Raw("('Stand-in for SQL Server - " + Version + " (X64) on SQLite '||sqlite_version())"); break;
                        // Both @@IDENTITY and SCOPE_IDENTITY read the same value here. On SQL
                        // Server, @@IDENTITY also reflects identity values generated by triggers
                        // in other scopes.
                        case "@@IDENTITY": t[i] = Tok.Raw("scope_identity()"); break;
                        case "@@TRANCOUNT": t[i] = new Tok(TK.Num, ctx.TranCount.ToString()); break;
                        case "@@SPID": t[i] = new Tok(TK.Num, ctx.Spid.ToString()); break;
                        // SQLite's changes() counts only rows changed by the most recent INSERT,
                        // UPDATE or DELETE. After a SELECT it still gives that earlier count,
                        // while SQL Server's @@ROWCOUNT gives the number of rows the SELECT
                        // returned.
                        case "@@ROWCOUNT": t[i] = Tok.Raw("changes()"); break;
                        default: throw new SqlError(137, "Must declare the scalar variable \"" + x.Text + "\".");
                    }
                }
            }
        }

        /// <summary>String +: a '+' between a string operand (literal, string parameter, text column) and an operand not
        /// known to be numeric becomes '||'; so does a '+' chained to such a '||'.</summary>
        static void Concat(List<Tok> t, RewriteContext ctx, List<KeyValuePair<string, string>> tables)
        {
            // Types are judged from single tokens only. A '+' whose operand is a function call or
            // a parenthesised expression therefore stays '+', which SQLite evaluates as numeric
            // addition. SQL Server concatenates whenever both operand types are strings.
            ST? TypeOf(int i)   // ST.NVarChar for strings, ST.Int for anything numeric, null if unknown
            {
                if (i < 0 || i >= t.Count) return null;
                var x = t[i];
                if (x.Kind == TK.Str) return ST.NVarChar;
                if (x.Kind == TK.Num) return ST.Int;
                if (x.IsParam) return !ctx.Params.TryGetValue(x.Text, out var v) || v is DBNull ? (ST?)null : v is string ? ST.NVarChar : ST.Int;
                if (!x.IsName || (i + 1 < t.Count && (t[i + 1].IsSym("(") || t[i + 1].IsSym(".")))) return null;
                foreach (var tb in tables)
                {
                    var cols = ctx.Columns(tb.Key, tb.Value);
                    if (cols != null && cols.TryGetValue(x.Name, out var decl))
                    {
                        var ct = Values.FromDecl(decl)?.T;
                        return ct == ST.NVarChar ? ST.NVarChar : ct == ST.Int || ct == ST.Decimal || ct == ST.Float || ct == ST.Bit ? ST.Int : (ST?)null;
                    }
                }
                return null;
            }
            bool changed = true;
            while (changed)
            {
                changed = false;
                for (int i = 1; i + 1 < t.Count; i++)
                {
                    if (!t[i].IsSym("+")) continue;
                    int r = i + 2 < t.Count && t[i + 2].IsSym(".") ? i + 3 : i + 1;
                    int prevOp = i >= 2 && t[i - 2].IsSym(".") ? i - 4 : i - 2;
                    ST? left = TypeOf(i - 1), right = TypeOf(r);
                    if (left == ST.Int || right == ST.Int) continue;
                    if (left == ST.NVarChar || right == ST.NVarChar || (r + 1 < t.Count && t[r + 1].IsSym("||")) || (prevOp >= 0 && t[prevOp].IsSym("||")))
                    { t[i] = Tok.S("||"); changed = true; }
                }
            }
        }

        /// <summary>Names of the common table expressions of a WITH statement.</summary>
        static HashSet<string> CteNames(List<Tok> t)
        {
            var names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            if (t.Count == 0 || !t[0].Is("WITH")) return names;
            int k = 1;
            while (k < t.Count && t[k].IsName)
            {
                names.Add(t[k++].Name);
                if (k < t.Count && t[k].IsSym("(")) k = Lexer.Match(t, k) + 1;
                if (k < t.Count && t[k].Is("AS")) k++;
                if (k < t.Count && t[k].IsSym("(")) k = Lexer.Match(t, k) + 1;
                if (k < t.Count && t[k].IsSym(",")) k++; else break;
            }
            return names;
        }

        /// <summary>Qualifies table names after FROM, JOIN, INTO, UPDATE, DELETE, INSERT and TABLE with the current database.</summary>
        static void Qualify(List<Tok> t, RewriteContext ctx, HashSet<string> ctes, List<KeyValuePair<string, string>> tables)
        {
            for (int i = 0; i < t.Count; i++)
            {
                var w = t[i];
                bool next = i + 1 < t.Count;
                if (!(w.Is("FROM") || w.Is("JOIN") || w.Is("INTO") || w.Is("UPDATE") || w.Is("TABLE")
                      || (w.Is("DELETE") && next && !t[i + 1].Is("FROM")) || (w.Is("INSERT") && next && !t[i + 1].Is("INTO"))))
                    continue;
                int k = i + 1;
                while (k < t.Count)
                {
                    if (t[k].IsSym("(")) k = Lexer.Match(t, k) + 1;
                    else if (!t[k].IsName) break;
                    else if (k + 2 < t.Count && t[k + 1].IsSym(".") && t[k + 2].IsName)
                    { tables.Add(new KeyValuePair<string, string>(t[k].Name, t[k + 2].Name)); k += 3; }
                    else if (ctes.Contains(t[k].Name) || t[k].Kind == TK.Raw) k++;
                    else
                    {
                        tables.Add(new KeyValuePair<string, string>(ctx.Db, t[k].Name));
                        if (ctx.Db != null) { t.Insert(k, Tok.Ident(ctx.Db)); t.Insert(k + 1, Tok.S(".")); k += 2; }
                        k++;
                    }
                    if (!w.Is("FROM")) break;
                    if (k < t.Count && t[k].Is("AS")) k++;
                    if (k < t.Count && t[k].IsName) k++;
                    if (k < t.Count && t[k].IsSym(",")) k++; else break;
                }
            }
        }

        /// <summary>Date strings ('yyyymmdd[ hh:mm:ss]' and other common forms) and string parameters compared with,
        /// or inserted into, a datetime column become the canonical text 'yyyy-MM-dd HH:mm:ss.fff'.</summary>
        static void DateValues(List<Tok> t, RewriteContext ctx, List<KeyValuePair<string, string>> tables)
        {
            bool IsDateColumn(string col)
            {
                if (col == null) return false;
                foreach (var tb in tables)
                {
                    var cols = ctx.Columns(tb.Key, tb.Value);
                    if (cols != null && cols.TryGetValue(col, out var decl) && Values.IsDateDecl(decl)) return true;
                }
                return false;
            }
            var insertCols = new Dictionary<int, string>();
            int values = t.FindIndex(x => x.Is("VALUES"));
            if (t.Count > 0 && t[0].Is("INSERT") && values > 0)
            {
                int open = t.FindIndex(x => x.IsSym("("));
                if (open > 0 && open < values)
                {
                    var cols = Lexer.SplitCommas(t, open + 1, Lexer.Match(t, open)).Select(c => c.Count > 0 ? c[c.Count - 1].Name : null).ToList();
                    for (int k = values + 1; k < t.Count && t[k].IsSym("("); )
                    {
                        int close = Lexer.Match(t, k), idx = 0, depth = 0;
                        for (int m = k + 1; m < close; m++)
                        {
                            if (t[m].IsSym("(")) depth++; else if (t[m].IsSym(")")) depth--;
                            else if (depth == 0 && t[m].IsSym(",")) idx++;
                            else if (depth == 0 && idx < cols.Count) insertCols[m] = cols[idx];
                        }
                        k = close + 1;
                        if (k < t.Count && t[k].IsSym(",")) k++;
                    }
                }
            }
            for (int i = 0; i < t.Count; i++)
            {
                string text = t[i].Kind == TK.Str ? t[i].Text : t[i].IsParam && ctx.Params.TryGetValue(t[i].Text, out var pv) ? pv as string : null;
                if (text == null || !Values.TryParseDate(text, out var d)) continue;
                if (!insertCols.TryGetValue(i, out var col)) col = ComparedColumn(t, i);
                if (!IsDateColumn(col)) continue;
                if (t[i].Kind == TK.Str) t[i] = Tok.Str(Values.Canonical(d));
                else ctx.Params[t[i].Text] = Values.Canonical(d);
            }
        }

        static bool IsCmp(Tok x) => x.Kind == TK.Sym && (x.Text == "=" || x.Text == "<" || x.Text == ">" || x.Text == "<=" || x.Text == ">=" || x.Text == "<>" || x.Text == "!=");

        /// <summary>The column a value at t[i] is compared with: "col op value", "value op col", BETWEEN and IN lists.</summary>
        static string ComparedColumn(List<Tok> t, int i)
        {
            if (i + 2 < t.Count && IsCmp(t[i + 1]) && t[i + 2].IsName)
                return i + 4 < t.Count && t[i + 3].IsSym(".") && t[i + 4].IsName ? t[i + 4].Name : t[i + 2].Name;
            for (int j = i - 1; j >= 0; j--)
            {
                var x = t[j];
                if (x.IsName) return x.Name;
                if (!(IsCmp(x) || x.Kind == TK.Str || x.Kind == TK.Num || x.IsParam || x.IsSym(",") || x.IsSym("(")
                      || x.Is("AND") || x.Is("BETWEEN") || x.Is("IN") || x.Is("NOT"))) return null;
            }
            return null;
        }

        /// <summary>TOP n / TOP (n) to LIMIT n at the end of that SELECT's own scope; UNION branches are wrapped.</summary>
        static void TopToLimit(List<Tok> t)
        {
            for (int i = t.Count - 1; i >= 0; i--)
            {
                if (!t[i].Is("SELECT")) continue;
                int j = i + 1;
                while (j < t.Count && (t[j].Is("DISTINCT") || t[j].Is("ALL"))) j++;
                if (j + 1 >= t.Count || !t[j].Is("TOP")) continue;
                int k = j + 1;
                List<Tok> n;
                if (t[k].IsSym("(")) { int e = Lexer.Match(t, k); n = t.GetRange(k, e - k + 1); k = e + 1; }
                else n = new List<Tok> { t[k++] };
                // TOP ... PERCENT and TOP ... WITH TIES raise an error here, although SQL Server
                // supports both.
                if (k < t.Count && (t[k].Is("PERCENT") || t[k].Is("WITH"))) throw new SqlError(102, "TOP " + t[k].Text + " is not supported by the stand-in.");
                t.RemoveRange(j, k - j);
                int m = j, depth = 0;
                for (; m < t.Count; m++)
                {
                    if (t[m].IsSym("(")) depth++;
                    else if (t[m].IsSym(")")) { if (depth == 0) break; depth--; }
                    else if (depth == 0 && (t[m].Is("UNION") || t[m].Is("EXCEPT") || t[m].Is("INTERSECT"))) break;
                }
                bool wrap = (m < t.Count && !t[m].IsSym(")"))
                    || (i > 0 && (t[i - 1].Is("ALL") || t[i - 1].Is("UNION") || t[i - 1].Is("EXCEPT") || t[i - 1].Is("INTERSECT")));
                var tail = new List<Tok> { Tok.W("LIMIT") };
                tail.AddRange(n);
                if (wrap) tail.Add(Tok.S(")"));
                t.InsertRange(m, tail);
                if (wrap) t.InsertRange(i, new[] { Tok.W("SELECT"), Tok.S("*"), Tok.W("FROM"), Tok.S("(") });
            }
        }

        static int MainVerb(List<Tok> t)
        {
            if (t.Count == 0 || !t[0].Is("WITH")) return 0;
            int depth = 0;
            for (int i = 1; i < t.Count; i++)
            {
                if (t[i].IsSym("(")) depth++;
                else if (t[i].IsSym(")")) depth--;
                else if (depth == 0 && (t[i].Is("SELECT") || t[i].Is("INSERT") || t[i].Is("UPDATE") || t[i].Is("DELETE"))) return i;
            }
            return t.Count;
        }

        static List<List<Tok>> SelectList(List<Tok> t, int s)
        {
            int a = s + 1;
            while (a < t.Count && (t[a].Is("DISTINCT") || t[a].Is("ALL"))) a++;
            int e = a, depth = 0;
            for (; e < t.Count; e++)
            {
                if (t[e].IsSym("(")) depth++;
                else if (t[e].IsSym(")")) depth--;
                else if (depth == 0 && t[e].Kind == TK.Word && (t[e].Is("FROM") || t[e].Is("WHERE") || t[e].Is("GROUP") || t[e].Is("ORDER")
                         || t[e].Is("HAVING") || t[e].Is("UNION") || t[e].Is("EXCEPT") || t[e].Is("INTERSECT") || t[e].Is("LIMIT") || t[e].Is("INTO")))
                    break;
            }
            return Lexer.SplitCommas(t, a, e);
        }

        /// <summary>CREATE TABLE of the schema scripts: SQL Server types kept as declared, IDENTITY to INTEGER PRIMARY KEY
        /// AUTOINCREMENT, text columns COLLATE NOCASE, storage options and constraint names dropped.</summary>
        static List<Tok> CreateTable(List<Tok> t, RewriteContext ctx, Rewritten r)
        {
            int open = t.FindIndex(x => x.IsSym("("));
            if (open < 0) throw new SqlError(102, "Incorrect syntax near 'TABLE'.");
            int close = Lexer.Match(t, open);
            var head = t.GetRange(0, open);
            Qualify(head, ctx, new HashSet<string>(), r.Tables);
            var items = Lexer.SplitCommas(t, open + 1, close);
            string identity = null;
            foreach (var it in items)
                if (it.Count > 1 && it[0].IsName && it.Any(x => x.Is("IDENTITY"))) identity = it[0].Name;
            var outItems = new List<List<Tok>>();
            foreach (var item in items)
            {
                var it = new List<Tok>(item);
                it.RemoveAll(x => x.Is("CLUSTERED") || x.Is("NONCLUSTERED") || x.Is("ROWGUIDCOL") || x.Is("SPARSE"));
                for (int k = 0; k + 1 < it.Count; k++)   // storage options: ON [PRIMARY], WITH (...)
                {
                    if (it[k].Is("ON") && it[k + 1].IsName) { it.RemoveRange(k, 2); k--; }
                    else if (it[k].Is("WITH") && it[k + 1].IsSym("(")) { it.RemoveRange(k, Lexer.Match(it, k + 1) - k + 1); k--; }
                }
                if (it.Count > 1 && it[0].Is("CONSTRAINT")) it.RemoveRange(0, 2);
                if (it.Count == 0 || it[0].Is("INDEX")) continue;
                if (it[0].Is("PRIMARY") || it[0].Is("UNIQUE") || it[0].Is("FOREIGN") || it[0].Is("CHECK"))
                {
                    if (it[0].Is("PRIMARY") && identity != null)
                    {
                        var cols = it.Where(x => x.IsName && !x.Is("ASC") && !x.Is("DESC")).Select(x => x.Name).ToList();
                        if (cols.Count == 1 && cols[0].Equals(identity, StringComparison.OrdinalIgnoreCase)) continue;
                        it.RemoveRange(0, 2);
                        it.Insert(0, Tok.W("UNIQUE"));
                    }
                    int refs = it.FindIndex(x => x.Is("REFERENCES"));
                    if (refs >= 0 && refs + 3 < it.Count && it[refs + 2].IsSym(".")) it.RemoveRange(refs + 1, 2);
                    outItems.Add(it);
                    continue;
                }
                var col = new List<Tok> { it[0] };
                int p = 1;
                string typeName = p < it.Count && it[p].IsName ? it[p++].Name : "";
                var typeArgs = new List<Tok>();
                if (p < it.Count && it[p].IsSym("("))
                {
                    int e = Lexer.Match(it, p);
                    typeArgs = it.GetRange(p, e - p + 1).Select(x => x.Is("MAX") ? new Tok(TK.Num, "2147483647") : x).ToList();
                    p = e + 1;
                }
                bool isIdentity = it.Any(x => x.Is("IDENTITY"));
                // The IDENTITY seed and increment are discarded, as is the declared type.
                // IDENTITY(100,10) on a bigint column becomes an INTEGER key numbered 1, 2, 3 by
                // AUTOINCREMENT instead of 100, 110, 120. The column also becomes the primary key
                // even where SQL Server would only number it.
                if (isIdentity) col.AddRange(new[] { Tok.W("INTEGER"), Tok.W("PRIMARY"), Tok.W("KEY"), Tok.W("AUTOINCREMENT") });
                else
                {
                    if (typeName.Length > 0) col.Add(Tok.W(typeName));
                    col.AddRange(typeArgs);
                    // Text columns are always case-insensitive here, and any COLLATE clause in the
                    // script is skipped below. SQL Server decides case sensitivity by the column
                    // or database collation.
                    if (TextTypes.Contains(typeName)) { col.Add(Tok.W("COLLATE")); col.Add(Tok.W("NOCASE")); }
                }
                for (; p < it.Count; p++)
                {
                    var x = it[p];
                    if (x.Is("IDENTITY")) { if (p + 1 < it.Count && it[p + 1].IsSym("(")) p = Lexer.Match(it, p + 1); }
                    else if (x.Is("CONSTRAINT") || x.Is("COLLATE")) p++;
                    else if (isIdentity && x.Is("PRIMARY") && p + 1 < it.Count && it[p + 1].Is("KEY")) p++;
                    else if (x.Is("NOT") && p + 2 < it.Count && it[p + 1].Is("FOR") && it[p + 2].Is("REPLICATION")) p += 2;
                    else if (x.Is("DEFAULT") && p + 2 < it.Count && it[p + 1].Kind == TK.Word && it[p + 2].IsSym("("))
                    {
                        int e = Lexer.Match(it, p + 2);
                        col.Add(x); col.Add(Tok.S("(")); col.AddRange(it.GetRange(p + 1, e - p)); col.Add(Tok.S(")"));
                        p = e;
                    }
                    else if (x.Is("DEFAULT") && p + 1 < it.Count && it[p + 1].Kind == TK.Raw)
                    { col.Add(x); col.Add(Tok.S("(")); col.Add(it[p + 1]); col.Add(Tok.S(")")); p++; }
                    else col.Add(x);
                }
                outItems.Add(col);
            }
            var result = new List<Tok>(head) { Tok.S("(") };
            for (int k = 0; k < outItems.Count; k++)
            {
                if (k > 0) result.Add(Tok.S(","));
                result.AddRange(outItems[k]);
            }
            result.Add(Tok.S(")"));
            return result;
        }

        /// <summary>CREATE [UNIQUE] [NON]CLUSTERED INDEX ix ON [db.]t (cols) ... to CREATE INDEX IF NOT EXISTS db.[t_ix] ON t (cols).</summary>
        static List<Tok> CreateIndex(List<Tok> t, RewriteContext ctx)
        {
            int ix = t.FindIndex(x => x.Is("INDEX")), on = t.FindIndex(x => x.Is("ON"));
            if (ix < 0 || on != ix + 2 || on + 2 >= t.Count) throw new SqlError(102, "Incorrect syntax near 'INDEX'.");
            string db = ctx.Db, table;
            int k = on + 1;
            if (k + 2 < t.Count && t[k + 1].IsSym(".")) { db = t[k].Name; table = t[k + 2].Name; k += 3; }
            else table = t[k++].Name;
            if (k >= t.Count || !t[k].IsSym("(")) throw new SqlError(102, "Incorrect syntax near 'ON'.");
            int close = Lexer.Match(t, k);
            var r = new List<Tok> { Tok.W("CREATE") };
            if (t.Take(ix).Any(x => x.Is("UNIQUE"))) r.Add(Tok.W("UNIQUE"));
            // IF NOT EXISTS makes a repeated CREATE INDEX succeed silently, where SQL Server
            // raises an error for an index name that already exists. The index is renamed to
            // table_name, and only the key column list and a WHERE filter are kept, so INCLUDE
            // columns and index options are lost.
            r.AddRange(new[] { Tok.W("INDEX"), Tok.W("IF"), Tok.W("NOT"), Tok.W("EXISTS") });
            if (db != null) { r.Add(Tok.Ident(db)); r.Add(Tok.S(".")); }
            r.Add(Tok.Ident(table + "_" + t[ix + 1].Name));
            r.Add(Tok.W("ON"));
            r.Add(Tok.Ident(table));
            r.AddRange(t.GetRange(k, close - k + 1));
            int where = t.FindIndex(close, x => x.Is("WHERE"));
            if (where > 0)
            {
                int end = t.FindIndex(where, x => x.Is("WITH") || x.Is("ON"));
                r.AddRange(t.GetRange(where, (end < 0 ? t.Count : end) - where));
            }
            return r;
        }
    }
}
