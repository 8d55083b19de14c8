// Stand-in for SQL Server, written for this project: a small T-SQL tokenizer that respects
// 'strings', N'strings', [brackets], "quoted names", -- and /* */ comments, and splits batches at ';'.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace SqlServerStandIn
{
    enum TK { Word, Bracket, Quoted, Str, Num, Sym, Raw }

    /// <summary>One significant token. For strings, Text is the unescaped content (no quotes, no N prefix).</summary>
    sealed class Tok
    {
        public readonly TK Kind;
        public readonly string Text;
        public Tok(TK kind, string text) { Kind = kind; Text = text; }

        /// <summary>
        /// IsName treats any bare word outside this list as an identifier, so T-SQL reserved words
        /// missing here, such as MERGE or TRUNCATE, count as names, while LIMIT, which T-SQL does
        /// not reserve, does not.
        /// </summary>
        public static readonly HashSet<string> Keywords = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "SELECT","FROM","WHERE","JOIN","INNER","LEFT","RIGHT","OUTER","FULL","CROSS","ON","AND","OR","NOT","IN","IS",
            "NULL","LIKE","BETWEEN","EXISTS","CASE","WHEN","THEN","ELSE","END","AS","ORDER","BY","GROUP","HAVING","UNION",
            "ALL","EXCEPT","INTERSECT","DISTINCT","TOP","INSERT","INTO","VALUES","UPDATE","SET","DELETE","CREATE","TABLE",
            "INDEX","DROP","ALTER","WITH","LIMIT","ASC","DESC","OVER","PARTITION","PRIMARY","KEY","UNIQUE","DEFAULT",
            "CONSTRAINT","REFERENCES","FOREIGN","CHECK","COLLATE","ESCAPE","USING","OUTPUT","OPTION","IF"
        };

        public bool Is(string word) => Kind == TK.Word && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase);
        public bool IsSym(string s) => Kind == TK.Sym && Text == s;
        public bool IsParam => Kind == TK.Word && Text.Length > 1 && Text[0] == '@' && Text[1] != '@';
        /// <summary>An identifier: [x], "x" or a bare word that is neither a keyword nor a variable.</summary>
        public bool IsName => Kind == TK.Bracket || Kind == TK.Quoted
            || (Kind == TK.Word && Text[0] != '@' && !Keywords.Contains(Text));
        public string Name => Kind == TK.Bracket ? Text.Substring(1, Text.Length - 2).Replace("]]", "]")
            : Kind == TK.Quoted ? Text.Substring(1, Text.Length - 2).Replace("\"\"", "\"") : Text;
        public string Sql => Kind == TK.Str ? "'" + Text.Replace("'", "''") + "'" : Text;
        public override string ToString() => Sql;

        public static Tok W(string s) => new Tok(TK.Word, s);
        public static Tok S(string s) => new Tok(TK.Sym, s);
        public static Tok Str(string s) => new Tok(TK.Str, s);
        public static Tok Raw(string s) => new Tok(TK.Raw, s);
        public static Tok Ident(string name) => new Tok(TK.Bracket, "[" + name.Replace("]", "]]") + "]");
    }

    static class Lexer
    {
        public static List<Tok> Tokenize(string sql)
        {
            var list = new List<Tok>();
            int i = 0, n = sql.Length;
            while (i < n)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < n && sql[i + 1] == '-') { while (i < n && sql[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < n && sql[i + 1] == '*')
                {
                    int depth = 0;   // T-SQL block comments nest
                    do
                    {
                        if (i + 1 >= n) throw new SqlError(113, "Missing end comment mark '*/'.");
                        if (sql[i] == '/' && sql[i + 1] == '*') { depth++; i += 2; }
                        else if (sql[i] == '*' && sql[i + 1] == '/') { depth--; i += 2; }
                        else i++;
                    } while (depth > 0);
                    continue;
                }
                // The N prefix is dropped, so N'x' and 'x' give the same token, whereas SQL Server
                // types the first as nvarchar and the second as varchar.
                if ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\'') { i++; c = '\''; }
                if (c == '\'')
                {
                    var sb = new StringBuilder();
                    i++;
                    while (true)
                    {
                        if (i >= n) throw new SqlError(105, "Unclosed quotation mark after the character string '" + sb + "'.");
                        if (sql[i] == '\'') { if (i + 1 < n && sql[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
                        sb.Append(sql[i++]);
                    }
                    list.Add(new Tok(TK.Str, sb.ToString()));
                    continue;
                }
                // Double-quoted text always becomes an identifier here, as in SQL Server only with
                // QUOTED_IDENTIFIER ON; the engine ignores SET QUOTED_IDENTIFIER OFF, so it never
                // turns into a string.
                if (c == '[' || c == '"')
                {
                    char close = c == '[' ? ']' : '"';
                    int start = i++;
                    while (true)
                    {
                        if (i >= n) throw new SqlError(105, "Unclosed quotation mark after the character string '" + sql.Substring(start) + "'.");
                        if (sql[i] == close) { if (i + 1 < n && sql[i + 1] == close) { i += 2; continue; } i++; break; }
                        i++;
                    }
                    list.Add(new Tok(c == '[' ? TK.Bracket : TK.Quoted, sql.Substring(start, i - start)));
                    continue;
                }
                if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1]) && (list.Count == 0 || !list[list.Count - 1].IsName)))
                {
                    int start = i;
                    if (c == '0' && i + 1 < n && (sql[i + 1] == 'x' || sql[i + 1] == 'X'))
                    {
                        i += 2; while (i < n && Uri.IsHexDigit(sql[i])) i++;
                        list.Add(new Tok(TK.Num, sql.Substring(start, i - start)));
                        continue;
                    }
                    while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    if (i < n && (sql[i] == 'e' || sql[i] == 'E') && i + 1 < n && (char.IsDigit(sql[i + 1]) || ((sql[i + 1] == '-' || sql[i + 1] == '+') && i + 2 < n && char.IsDigit(sql[i + 2]))))
                    {
                        i += 2; while (i < n && char.IsDigit(sql[i])) i++;
                    }
                    list.Add(new Tok(TK.Num, sql.Substring(start, i - start)));
                    continue;
                }
                if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    int start = i;
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$')) i++;
                    list.Add(new Tok(TK.Word, sql.Substring(start, i - start)));
                    continue;
                }
                string two = i + 1 < n ? sql.Substring(i, 2) : "";
                if (two == "<=" || two == ">=" || two == "<>" || two == "!=" || two == "||" || two == "!<" || two == "!>")
                {
                    list.Add(new Tok(TK.Sym, two == "!<" ? ">=" : two == "!>" ? "<=" : two));
                    i += 2;
                    continue;
                }
                list.Add(new Tok(TK.Sym, c.ToString()));
                i++;
            }
            return list;
        }

        /// <summary>Statements of a batch: split at ';' (quotes, brackets and comments are already single tokens).</summary>
        public static List<List<Tok>> Split(List<Tok> toks)
        {
            var result = new List<List<Tok>>();
            var cur = new List<Tok>();
            foreach (var t in toks)
            {
                // Statements are split only at semicolons, so two statements without ';' between
                // them stay one statement here, whereas SQL Server finds statement boundaries
                // without them.
                if (t.IsSym(";")) { if (cur.Count > 0) result.Add(cur); cur = new List<Tok>(); }
                else cur.Add(t);
            }
            if (cur.Count > 0) result.Add(cur);
            return result;
        }

        /// <summary>Index of the ')' matching the '(' at <paramref name="open"/>.</summary>
        public static int Match(List<Tok> t, int open)
        {
            int depth = 0;
            for (int i = open; i < t.Count; i++)
            {
                if (t[i].IsSym("(")) depth++;
                else if (t[i].IsSym(")") && --depth == 0) return i;
            }
            throw new SqlError(102, "Incorrect syntax near '('.");
        }

        /// <summary>Splits t[from..to) at commas of depth 0.</summary>
        public static List<List<Tok>> SplitCommas(List<Tok> t, int from, int to)
        {
            var parts = new List<List<Tok>>();
            var cur = new List<Tok>();
            int depth = 0;
            for (int i = from; i < to; i++)
            {
                if (t[i].IsSym("(")) depth++;
                else if (t[i].IsSym(")")) depth--;
                if (depth == 0 && t[i].IsSym(",")) { parts.Add(cur); cur = new List<Tok>(); }
                else cur.Add(t[i]);
            }
            parts.Add(cur);
            return parts;
        }

        public static string Join(IList<Tok> t)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < t.Count; i++)
            {
                if (i > 0 && !(t[i].IsSym(".") || t[i - 1].IsSym(".") || t[i].IsSym(",") || t[i].IsSym(")") || t[i - 1].IsSym("(")))
                    sb.Append(' ');
                sb.Append(t[i].Sql);
            }
            return sb.ToString();
        }
    }

    /// <summary>An error reported to the client as a TDS ERROR token (and so as SqlException).</summary>
    sealed class SqlError : Exception
    {
        public readonly int Number;
        public SqlError(int number, string message) : base(message) { Number = number; }
    }
}
