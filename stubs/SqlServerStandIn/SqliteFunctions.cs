// Stand-in for SQL Server, written for this project: T-SQL functions registered on the SQLite connection
// (LIKE with T-SQL semantics, SCOPE_IDENTITY, CHARINDEX, UPPER) and native access to result columns.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    static class TsqlFunctions
    {
        static bool registered;
        static readonly Dictionary<string, Regex> Patterns = new Dictionary<string, Regex>();

        public static void Register()
        {
            lock (Patterns)
            {
                if (registered) return;
                foreach (var t in new[] { typeof(Like2), typeof(Like3), typeof(ScopeIdentity), typeof(CharIndex2), typeof(CharIndex3), typeof(Upper) })
                    SqliteFunction.RegisterFunction(t);
                registered = true;
            }
        }

        static string Str(object o) => o == null || o is DBNull ? null : Convert.ToString(o, CultureInfo.InvariantCulture);

        /// <summary>T-SQL LIKE: case-insensitive, % _ and [a-z] [^x] [[] classes. SQLite calls like(pattern, value[, escape]).</summary>
        public static object Like(object pattern, object value, object escape)
        {
            // Matching is always case-insensitive, and only the first character of the escape
            // string is used. SQL Server's LIKE follows the collation of the operands, which may
            // be case-sensitive.
            string p = Str(pattern), v = Str(value), e = Str(escape);
            if (p == null || v == null) return null;
            Regex re;
            lock (Patterns)
            {
                string key = e + "\u0001" + p;
                if (!Patterns.TryGetValue(key, out re)) Patterns[key] = re = ToRegex(p, string.IsNullOrEmpty(e) ? (char?)null : e[0]);
            }
            return re.IsMatch(v) ? 1L : 0L;
        }

        static Regex ToRegex(string p, char? esc)
        {
            var sb = new StringBuilder("^");
            for (int i = 0; i < p.Length; i++)
            {
                char c = p[i];
                if (esc == c && i + 1 < p.Length) sb.Append(Regex.Escape(p[++i].ToString()));
                else if (c == '%') sb.Append(".*");
                else if (c == '_') sb.Append('.');
                else if (c == '[' && p.IndexOf(']', i + 1) > i + 1)
                {
                    int close = p.IndexOf(']', i + 1);
                    string body = p.Substring(i + 1, close - i - 1);
                    sb.Append('[');
                    int k = 0;
                    if (body.Length > 1 && body[0] == '^') { sb.Append('^'); k = 1; }
                    for (; k < body.Length; k++)
                    {
                        char b = body[k];
                        if (b == '-' && k > 0 && k < body.Length - 1) sb.Append('-');
                        else if ("\\]^[-".IndexOf(b) >= 0) sb.Append('\\').Append(b);
                        else sb.Append(b);
                    }
                    sb.Append(']');
                    i = close;
                }
                else sb.Append(Regex.Escape(c.ToString()));
            }
            return new Regex(sb.Append('$').ToString(), RegexOptions.IgnoreCase | RegexOptions.Singleline | RegexOptions.CultureInvariant);
        }

        public static object CharIndex(object find, object within, object start)
        {
            string f = Str(find), w = Str(within);
            if (f == null || w == null) return null;
            int s = Math.Max(0, (start == null ? 1 : Convert.ToInt32(start)) - 1);
            if (s > w.Length) return 0L;
            // The search is always ordinal and case-insensitive. SQL Server's CHARINDEX follows
            // the collation of its inputs, so it is case-sensitive under a case-sensitive
            // collation.
            return (long)(w.IndexOf(f, s, StringComparison.OrdinalIgnoreCase) + 1);
        }

        [SqliteFunction(Name = "like", Arguments = 2, FuncType = FunctionType.Scalar)]
        sealed class Like2 : SqliteFunction { public override object Invoke(object[] a) => Like(a[0], a[1], null); }
        [SqliteFunction(Name = "like", Arguments = 3, FuncType = FunctionType.Scalar)]
        sealed class Like3 : SqliteFunction { public override object Invoke(object[] a) => Like(a[0], a[1], a[2]); }
        [SqliteFunction(Name = "scope_identity", Arguments = 0, FuncType = FunctionType.Scalar)]
        sealed class ScopeIdentity : SqliteFunction { public override object Invoke(object[] a) => Engine.Current?.LastIdentity; }
        [SqliteFunction(Name = "charindex", Arguments = 2, FuncType = FunctionType.Scalar)]
        sealed class CharIndex2 : SqliteFunction { public override object Invoke(object[] a) => CharIndex(a[0], a[1], null); }
        [SqliteFunction(Name = "charindex", Arguments = 3, FuncType = FunctionType.Scalar)]
        sealed class CharIndex3 : SqliteFunction { public override object Invoke(object[] a) => CharIndex(a[0], a[1], a[2]); }
    }

    // SQLite's upper() folds ASCII only; T-SQL's UPPER folds every letter.
    [SqliteFunction(Name = "upper", Arguments = 1, FuncType = FunctionType.Scalar)]
    sealed class Upper : SqliteFunction { public override object Invoke(object[] a) => a[0] is string s ? s.ToUpperInvariant() : a[0]; }

    /// <summary>Reads result columns straight from the statement Mono.Data.Sqlite is stepping: the declared type
    /// (decltype) and the stored value with its own storage class, without Mono's decltype-driven conversions.</summary>
    static class Native
    {
        const string Lib = "libsqlite3.so.0";
        [DllImport(Lib)] static extern int sqlite3_column_type(IntPtr stmt, int i);
        [DllImport(Lib)] static extern long sqlite3_column_int64(IntPtr stmt, int i);
        [DllImport(Lib)] static extern double sqlite3_column_double(IntPtr stmt, int i);
        [DllImport(Lib)] static extern IntPtr sqlite3_column_text(IntPtr stmt, int i);
        [DllImport(Lib)] static extern IntPtr sqlite3_column_blob(IntPtr stmt, int i);
        [DllImport(Lib)] static extern int sqlite3_column_bytes(IntPtr stmt, int i);
        [DllImport(Lib)] static extern IntPtr sqlite3_column_decltype(IntPtr stmt, int i);

        const BindingFlags Any = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;
        static readonly FieldInfo ActiveStatement = typeof(SqliteDataReader).GetField("_activeStatement", Any);
        static readonly FieldInfo StatementHandle = ActiveStatement?.FieldType.GetField("_sqlite_stmt", Any);
        static readonly FieldInfo Handle = typeof(CriticalHandle).GetField("handle", Any);

        public static IntPtr Statement(SqliteDataReader rd)
        {
            var stmt = ActiveStatement?.GetValue(rd);
            var h = stmt == null ? null : StatementHandle?.GetValue(stmt);
            if (h == null) throw new InvalidOperationException("Mono.Data.Sqlite internals changed: no statement handle.");
            return h is IntPtr p ? p : (IntPtr)Handle.GetValue(h);
        }

        public static string DeclType(IntPtr stmt, int i)
        {
            var p = sqlite3_column_decltype(stmt, i);
            return p == IntPtr.Zero ? null : Marshal.PtrToStringAnsi(p);
        }

        public static object Value(IntPtr stmt, int i)
        {
            switch (sqlite3_column_type(stmt, i))
            {
                case 1: return sqlite3_column_int64(stmt, i);
                case 2: return sqlite3_column_double(stmt, i);
                case 3:
                {
                    var p = sqlite3_column_text(stmt, i);
                    var b = new byte[sqlite3_column_bytes(stmt, i)];
                    Marshal.Copy(p, b, 0, b.Length);
                    return Encoding.UTF8.GetString(b);
                }
                case 4:
                {
                    var p = sqlite3_column_blob(stmt, i);
                    var b = new byte[sqlite3_column_bytes(stmt, i)];
                    if (b.Length > 0) Marshal.Copy(p, b, 0, b.Length);
                    return b;
                }
                default: return null;
            }
        }
    }
}
