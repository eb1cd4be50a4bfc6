// Stands in for SQL Server: turns one T-SQL statement, as this project writes it, into the
// PostgreSQL statements that do the same (token level; only the T-SQL the project uses).
using System.Globalization;
using System.Text;

namespace SqlServerStandIn;

/// <summary>
/// Turns one T-SQL statement into PostgreSQL text by tokenizing it and rewriting the token list in
/// place, without parsing it as SQL Server does. Only the forms matched below are changed, and
/// every other token is emitted as written.
/// </summary>
public enum TK { Word, QId, Str, Num, Var, SysVar, Op, Raw }

public sealed class Tok
{
    public TK K; public string T;
    public Tok(TK k, string t) { K = k; T = t; }
    public bool Is(string w) => (K == TK.Word) && string.Equals(T, w, StringComparison.OrdinalIgnoreCase);
    public bool IsOp(string o) => K == TK.Op && T == o;
    public bool IsName => K == TK.Word || K == TK.QId;
    public override string ToString() => K + ":" + T;
}

/// <summary>What the rewrite of one statement gives: PostgreSQL statements and the names to answer with.</summary>
public sealed class Rewritten
{
    public List<string> Sql = new();
    public ushort CurCmd;                                     // TDS DONE curcmd
    public Dictionary<string, string> SelectNames = new();    // lower → as written in a select list
    public Dictionary<string, string> TokenNames = new();     // lower → as written anywhere
    public List<(string lname, string name)> Declared = new(); // names a DDL statement declares
    public string IdentityTable;                              // INSERT naming the identity column
    public string DeclTable;                                  // table whose columns a DDL statement declares
    public string CatalogView;                                // 'information_schema' or 'sys' when the statement reads one
}

public static class Rewrite
{
    // ---------------------------------------------------------------- tokens
    public static List<Tok> Tokenize(string s)
    {
        var r = new List<Tok>(); int i = 0, n = s.Length;
        while (i < n)
        {
            char c = s[i];
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && i + 1 < n && s[i + 1] == '-') { while (i < n && s[i] != '\n') i++; continue; }
            if (c == '/' && i + 1 < n && s[i + 1] == '*')
            {
                int depth = 0;
                while (i < n)
                {
                    if (i + 1 < n && s[i] == '/' && s[i + 1] == '*') { depth++; i += 2; }
                    else if (i + 1 < n && s[i] == '*' && s[i + 1] == '/') { depth--; i += 2; if (depth == 0) break; }
                    else i++;
                }
                continue;
            }
            if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < n && s[i + 1] == '\''))
            {
                if (c != '\'') i++;
                var sb = new StringBuilder(); i++;
                while (i < n) { if (s[i] == '\'') { if (i + 1 < n && s[i + 1] == '\'') { sb.Append('\''); i += 2; } else { i++; break; } } else sb.Append(s[i++]); }
                r.Add(new Tok(TK.Str, sb.ToString())); continue;
            }
            if (c == '[' || c == '"')
            {
                char close = c == '[' ? ']' : '"'; var sb = new StringBuilder(); i++;
                while (i < n) { if (s[i] == close) { if (i + 1 < n && s[i + 1] == close) { sb.Append(close); i += 2; } else { i++; break; } } else sb.Append(s[i++]); }
                r.Add(new Tok(TK.QId, sb.ToString())); continue;
            }
            if (c == '0' && i + 1 < n && (s[i + 1] == 'x' || s[i + 1] == 'X'))
            {
                int st = i; i += 2; while (i < n && Uri.IsHexDigit(s[i])) i++;
                r.Add(new Tok(TK.Raw, "'\\x" + s.Substring(st + 2, i - st - 2) + "'::bytea")); continue;
            }
            if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(s[i + 1])))
            {
                int st = i; while (i < n && (char.IsDigit(s[i]) || s[i] == '.')) i++;
                if (i < n && (s[i] == 'e' || s[i] == 'E') && i + 1 < n && (char.IsDigit(s[i + 1]) || ((s[i + 1] == '+' || s[i + 1] == '-') && i + 2 < n && char.IsDigit(s[i + 2]))))
                { i += 2; while (i < n && char.IsDigit(s[i])) i++; }
                r.Add(new Tok(TK.Num, s.Substring(st, i - st))); continue;
            }
            if (c == '@' || c == '#' || c == '_' || char.IsLetter(c))
            {
                int st = i; i++;
                while (i < n && (char.IsLetterOrDigit(s[i]) || s[i] == '_' || s[i] == '@' || s[i] == '#' || s[i] == '$')) i++;
                var w = s.Substring(st, i - st);
                r.Add(new Tok(w.StartsWith("@@") ? TK.SysVar : w.StartsWith("@") ? TK.Var : TK.Word, w)); continue;
            }
            string two = i + 1 < n ? s.Substring(i, 2) : "";
            if (two is "<>" or "!=" or ">=" or "<=" or "!<" or "!>" or "::" or "||") { r.Add(new Tok(TK.Op, two == "!<" ? ">=" : two == "!>" ? "<=" : two)); i += 2; continue; }
            r.Add(new Tok(TK.Op, c.ToString())); i++;
        }
        return r;
    }

    static readonly HashSet<string> PgOnlyReserved = new(StringComparer.OrdinalIgnoreCase)
    { "limit", "offset", "analyse", "analyze", "array", "both", "do", "leading", "trailing", "only", "placing",
      "returning", "symmetric", "asymmetric", "variadic", "verbose", "window", "lateral", "localtime",
      "localtimestamp", "ilike", "similar", "freeze", "concurrently", "overlaps", "natural", "current_role", "user", "authorization" };

    public static string Ident(string name)
    {
        var l = name.ToLowerInvariant();
        bool plain = l.Length > 0 && (l[0] == '_' || (l[0] >= 'a' && l[0] <= 'z')) && l.All(ch => ch == '_' || (ch >= 'a' && ch <= 'z') || (ch >= '0' && ch <= '9'));
        return plain && !PgOnlyReserved.Contains(l) ? l : "\"" + l.Replace("\"", "\"\"") + "\"";
    }

    public static string Quote(string s) => "'" + s.Replace("'", "''") + "'";

    public static string Emit(List<Tok> t, int from = 0, int to = -1)
    {
        if (to < 0) to = t.Count;
        var sb = new StringBuilder();
        for (int i = from; i < to; i++)
        {
            var k = t[i];
            if (sb.Length > 0 && !k.IsOp(".") && !(i > from && t[i - 1].IsOp("."))) sb.Append(' ');
            switch (k.K)
            {
                case TK.Word: sb.Append(Ident(k.T)); break;
                case TK.QId: sb.Append('"').Append(k.T.ToLowerInvariant().Replace("\"", "\"\"")).Append('"'); break;
                case TK.Str: sb.Append(Quote(k.T)); break;
                case TK.Var: throw new SqlError(137, $"Must declare the scalar variable \"{k.T}\".", 15);
                default: sb.Append(k.T); break;
            }
        }
        return sb.ToString();
    }


    // ---------------------------------------------------------------- helpers
    static int Match(List<Tok> t, int open)
    {
        int d = 0;
        for (int i = open; i < t.Count; i++)
        {
            if (t[i].IsOp("(")) d++;
            else if (t[i].IsOp(")")) { d--; if (d == 0) return i; }
        }
        return t.Count - 1;
    }

    static int MatchBack(List<Tok> t, int close)
    {
        int d = 0;
        for (int i = close; i >= 0; i--)
        {
            if (t[i].IsOp(")")) d++;
            else if (t[i].IsOp("(")) { d--; if (d == 0) return i; }
        }
        return 0;
    }

    static Tok Raw(string s) => new(TK.Raw, s);

    static readonly HashSet<string> Clause = new(StringComparer.OrdinalIgnoreCase)
    { "FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "FOR", "OPTION", "WINDOW" };

    static readonly HashSet<string> NotOperandEnd = new(StringComparer.OrdinalIgnoreCase)
    { "SELECT", "WHERE", "AND", "OR", "NOT", "THEN", "ELSE", "WHEN", "CASE", "ON", "BY", "SET", "VALUES", "IN", "IS",
      "LIKE", "RETURN", "DISTINCT", "HAVING", "BETWEEN", "AS", "TOP", "EXISTS", "ALL", "ANY", "SOME", "PRINT", "IF", "WHILE" };

    static bool OperandEnd(Tok p) => p.K switch
    {
        TK.Num or TK.Str or TK.QId or TK.Raw or TK.Var or TK.SysVar => true,
        TK.Op => p.T == ")",
        TK.Word => !NotOperandEnd.Contains(p.T),
        _ => false
    };

    // ---------------------------------------------------------------- types
    public static string PgType(string name, List<string> args, bool column)
    {
        var a = args.Count > 0 ? args[0] : null;
        switch (name.ToLowerInvariant())
        {
            case "int": case "integer": return "integer";
            case "bigint": return "bigint";
            // Both types map to smallint, which accepts negative values and values above 255 that
            // SQL Server's tinyint (0 to 255) rejects.
            case "smallint": case "tinyint": return "smallint";
            case "bit": return "boolean";
            case "decimal": case "numeric": case "dec": return args.Count == 0 ? "numeric(18,0)" : $"numeric({string.Join(",", args)})";
            case "money": return "numeric(19,4)";
            case "smallmoney": return "numeric(10,4)";
            // The precision argument is ignored and the result is always double precision, whereas
            // SQL Server stores float(1) to float(24) as real.
            case "float": case "double": return "double precision";
            case "real": return "real";
            // SQL Server rounds datetime to steps of .000, .003 or .007 seconds and smalldatetime
            // to the minute, while timestamp(3) keeps whole milliseconds for both.
            case "datetime": case "smalldatetime": return "timestamp(3)";
            // SQL Server's datetime2 and time default to 100-nanosecond precision, while these
            // PostgreSQL types keep microseconds.
            case "datetime2": return "timestamp";
            case "datetimeoffset": return "timestamptz";
            case "date": return "date";
            case "time": return "time";
            case "uniqueidentifier": return "uuid";
            // SQL Server fills a rowversion or timestamp column itself and changes it on every
            // update, whereas here it is a plain bytea column holding only what is written to it.
            case "varbinary": case "binary": case "image": case "rowversion": case "timestamp": return "bytea";
            case "char": case "nchar": case "varchar": case "nvarchar": case "text": case "ntext": case "sysname": case "xml": case "sql_variant":
                // Column lengths are dropped. SQL Server rejects a value longer than varchar(n) or
                // nvarchar(n) and pads char(n) or nchar(n) with spaces, and a citext column does
                // neither.
                if (column || a == null || a.Equals("max", StringComparison.OrdinalIgnoreCase)) return "citext";
                return $"varchar({a})";
            default: throw new SqlError(2715, $"Column, parameter, or variable: Cannot find data type {name}.");
        }
    }

    /// <summary>Reads a T-SQL type at t[i] (name, optional (args)); returns the index after it.</summary>
    static int ReadType(List<Tok> t, int i, out string name, out List<string> args)
    {
        name = t[i].T; args = new();
        int j = i + 1;
        if (j < t.Count && t[j].Is("varying")) j++;
        if (j < t.Count && t[j].IsOp("("))
        {
            int e = Match(t, j);
            for (int k = j + 1; k < e; k++) if (!t[k].IsOp(",")) args.Add(t[k].T);
            j = e + 1;
        }
        return j;
    }

    static string CastTarget(List<Tok> t, int i)
    {
        ReadType(t, i, out var name, out var args);
        return PgType(name, args, false);
    }

    // ---------------------------------------------------------------- statement
    public static Rewritten Statement(List<Tok> t, Func<Tok, Tok> varSubst, string db, Func<string, List<(string name, bool identity)>> columns = null)
    {
        var rw = new Rewritten();
        foreach (var k in t) if (k.IsName) rw.TokenNames.TryAdd(k.T.ToLowerInvariant(), k.T);
        for (int i = 0; i < t.Count; i++) if (t[i].K is TK.Var or TK.SysVar) t[i] = varSubst(t[i]);
        Names(t, db, rw);
        if (t.Count == 0) return rw;
        var first = t[0];
        if (first.Is("CREATE") && t.Count > 2 && t[1].Is("TABLE")) { CreateTable(t, rw); return rw; }
        if (first.Is("CREATE") && t.Any(x => x.Is("INDEX")) && !t.Any(x => x.Is("VIEW"))) { CreateIndex(t, rw); return rw; }
        if (first.Is("ALTER") && t.Count > 2 && t[1].Is("TABLE")) { AlterTable(t, rw); return rw; }
        if (first.Is("DROP") && t.Count > 2 && t[1].Is("INDEX")) { DropIndex(t, rw); return rw; }
        // SQL Server changes how the session behaves for options such as NOCOUNT, DATEFORMAT or
        // IDENTITY_INSERT, but here no SET statement has any effect.
        if (first.Is("SET")) return rw; // session options (ANSI_NULLS, QUOTED_IDENTIFIER, ...): nothing to do
        Hints(t);
        Unary(t);
        Functions(t);
        Like(t);
        Rollup(t);
        OrderNulls(t);
        Selects(t, rw);
        if (first.Is("SELECT") || first.Is("WITH")) rw.CurCmd = 0xC1;
        else if (first.Is("INSERT")) { rw.CurCmd = 0xC3; if (!t[1].Is("INTO")) t.Insert(1, new Tok(TK.Word, "INTO")); Identity(t, rw, columns); }
        else if (first.Is("DELETE")) { rw.CurCmd = 0xC4; if (!t[1].Is("FROM")) t.Insert(1, new Tok(TK.Word, "FROM")); }
        else if (first.Is("UPDATE")) { rw.CurCmd = 0xC5; UpdateSet(t); if (OutputDeleted(t, rw)) return rw; }
        else if (first.Is("TRUNCATE")) rw.CurCmd = 0;
        rw.Sql.Add(Emit(t));
        return rw;
    }

    /// <summary>dbo. prefixes, three-part names, catalog views.</summary>
    static void Names(List<Tok> t, string db, Rewritten rw)
    {
        for (int i = 0; i < t.Count; i++)
        {
            // db..x → db.x
            if (t[i].IsName && i + 2 < t.Count && t[i + 1].IsOp(".") && t[i + 2].IsOp(".")) { t.RemoveAt(i + 1); }
            if (t[i].IsName && t[i].T.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 1 < t.Count && t[i + 1].IsOp("."))
            {
                t.RemoveRange(i, 2);
                if (i > 0 && t[i - 1].IsOp(".") && i > 1 && t[i - 2].IsName) t[i - 2] = new Tok(TK.Raw, Ident(t[i - 2].T)); // db.x: the schema
                i--; continue;
            }
            if (t[i].IsName && i + 2 < t.Count && t[i + 1].IsOp(".") && t[i + 2].IsName)
            {
                var a = t[i].T.ToLowerInvariant(); var b = t[i + 2].T.ToLowerInvariant();
                string v = (a, b) switch
                {
                    ("information_schema", "tables") => "tsql.information_schema_tables",
                    ("information_schema", "columns") => "tsql.information_schema_columns",
                    ("information_schema", "routines") => "tsql.information_schema_routines",
                    ("sys", "columns") => "tsql.sys_columns",
                    ("sys", "tables") => "tsql.sys_tables",
                    ("sys", "objects") => "tsql.sys_objects",
                    ("sys", "procedures") => "tsql.sys_procedures",
                    ("sys", "indexes") => "tsql.sys_indexes",
                    ("sys", "views") => "tsql.sys_views",
                    _ => null
                };
                if (v != null) { t.RemoveRange(i, 3); t.Insert(i, Raw(v)); rw.CatalogView = a; }
            }
        }
    }

    static readonly HashSet<string> HintWords = new(StringComparer.OrdinalIgnoreCase)
    { "NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "PAGLOCK", "TABLOCK", "TABLOCKX", "READPAST", "XLOCK", "NOWAIT", "READCOMMITTED", "SERIALIZABLE", "REPEATABLEREAD" };

    static void Hints(List<Tok> t)
    {
        for (int i = 0; i < t.Count; i++)
        {
            // Locking and isolation hints are removed, so the statement runs under PostgreSQL's
            // usual locking. For example, NOLOCK does not read uncommitted rows and UPDLOCK takes
            // no update lock.
            if (!t[i].IsOp("(") || i + 1 >= t.Count || !HintWords.Contains(t[i + 1].T) || t[i + 1].K != TK.Word) continue;
            int e = Match(t, i);
            int s = i > 0 && t[i - 1].Is("WITH") ? i - 1 : i;
            t.RemoveRange(s, e - s + 1); i = s - 1;
        }
    }

    static void Unary(List<Tok> t)
    {
        for (int i = 0; i < t.Count; i++)
            if (t[i].IsOp("+") && (i == 0 || !OperandEnd(t[i - 1]))) { t.RemoveAt(i); i--; }
    }

    static string Unit(Tok u)
    {
        var s = u.T.ToLowerInvariant();
        // The dateparts microsecond (mcs), nanosecond (ns), iso_week (isowk, isoww) and tzoffset
        // are accepted by SQL Server but raise error 155 here.
        return s switch
        {
            "yy" or "yyyy" or "year" => "year", "qq" or "q" or "quarter" => "quarter", "mm" or "m" or "month" => "month",
            "dy" or "y" or "dayofyear" => "dayofyear", "dd" or "d" or "day" => "day", "wk" or "ww" or "week" => "week",
            "dw" or "w" or "weekday" => "weekday", "hh" or "hour" => "hour", "mi" or "n" or "minute" => "minute",
            "ss" or "s" or "second" => "second", "ms" or "millisecond" => "millisecond",
            _ => throw new SqlError(155, $"'{u.T}' is not a recognized datepart option.", 15)
        };
    }

    static void Functions(List<Tok> t)
    {
        for (int i = 0; i < t.Count - 1; i++)
        {
            if (t[i].K != TK.Word || !t[i + 1].IsOp("(")) continue;
            if (i > 0 && t[i - 1].IsOp(".")) continue;
            var f = t[i].T.ToUpperInvariant();
            int close = Match(t, i + 1);
            switch (f)
            {
                case "DATEDIFF": case "DATEADD": case "DATEPART": case "DATENAME":
                    t[i] = Raw("tsql." + f.ToLowerInvariant());
                    t[i + 2] = Raw(Quote(Unit(t[i + 2])));
                    break;
                case "ISNULL": t[i] = Raw("coalesce"); break;
                case "COUNT_BIG": t[i] = Raw("count"); break;
                case "SUM": case "AVG": t[i] = Raw("tsql." + f.ToLowerInvariant()); break;
                case "COUNT":
                    {
                        int end = close;
                        if (end + 1 < t.Count && t[end + 1].Is("OVER") && end + 2 < t.Count && t[end + 2].IsOp("(")) end = Match(t, end + 2);
                        t.Insert(end + 1, Raw("AS integer)"));
                        t.Insert(i, Raw("CAST("));
                        i++;
                        break;
                    }
                case "CAST":
                    {
                        int d = 0, asAt = -1;
                        for (int k = i + 1; k <= close; k++)
                        {
                            if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) d--;
                            else if (d == 1 && t[k].Is("AS")) asAt = k;
                        }
                        if (asAt < 0) break;
                        var ty = CastTarget(t, asAt + 1);
                        t.RemoveRange(asAt + 1, close - asAt - 1);
                        t.Insert(asAt + 1, Raw(ty.StartsWith("varchar(") ? ty + ") AS citext" : ty));
                        if (ty.StartsWith("varchar(")) t.Insert(i + 2, Raw("CAST("));
                        break;
                    }
                case "CONVERT":
                    {
                        // CONVERT(type, expr [, style])
                        int d = 0; var commas = new List<int>();
                        for (int k = i + 1; k <= close; k++)
                        {
                            if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) d--;
                            else if (d == 1 && t[k].IsOp(",")) commas.Add(k);
                        }
                        if (commas.Count == 0) break;
                        ReadType(t, i + 2, out var name, out var args);
                        var pg = PgType(name, args, false);
                        var expr = t.GetRange(commas[0] + 1, (commas.Count > 1 ? commas[1] : close) - commas[0] - 1);
                        string style = commas.Count > 1 ? Emit(t, commas[1] + 1, close) : null;
                        var outp = new List<Tok>();
                        bool textual = pg == "citext" || pg.StartsWith("varchar(");
                        if (style != null && textual) { outp.Add(Raw("CAST(tsql.convert_text(")); outp.AddRange(expr); outp.Add(Raw($", {style}) AS {pg})")); }
                        else if (style != null && pg.StartsWith("timestamp")) { outp.Add(Raw("tsql.convert_datetime(CAST(")); outp.AddRange(expr); outp.Add(Raw($" AS text), {style})")); }
                        else if (pg.StartsWith("varchar(")) { outp.Add(Raw("CAST(CAST(")); outp.AddRange(expr); outp.Add(Raw($" AS {pg}) AS citext)")); }
                        else { outp.Add(Raw("CAST(")); outp.AddRange(expr); outp.Add(Raw($" AS {pg})")); }
                        t.RemoveRange(i, close - i + 1);
                        t.InsertRange(i, outp);
                        i--; // rewrite nested calls inside expr
                        break;
                    }
            }
        }
    }

    /// <summary>LIKE ignores case and converts its left side to text, as SQL Server's default collation and conversions do.</summary>
    static void Like(List<Tok> t)
    {
        for (int i = 1; i < t.Count; i++)
        {
            if (!t[i].Is("LIKE")) continue;
            // ILIKE treats the brackets of T-SQL patterns such as [a-c] or [^a-c] as literal
            // characters, not as character classes.
            t[i] = Raw("ILIKE");
            int end = i - 1; if (t[end].Is("NOT")) end--;
            int start = end;
            if (t[end].IsOp(")")) { start = MatchBack(t, end); if (start > 0 && (t[start - 1].K == TK.Word || t[start - 1].K == TK.Raw) && !NotOperandEnd.Contains(t[start - 1].T)) start--; }
            while (start >= 2 && t[start - 1].IsOp(".") && t[start - 2].IsName) start -= 2;
            t.Insert(end + 1, Raw("AS text)"));
            t.Insert(start, Raw("CAST("));
            i += 2;
        }
    }

    /// <summary>GROUP BY a, b WITH ROLLUP → GROUP BY ROLLUP (a, b).</summary>
    static void Rollup(List<Tok> t)
    {
        for (int i = 0; i + 1 < t.Count; i++)
        {
            if (!t[i].Is("WITH") || !(t[i + 1].Is("ROLLUP") || t[i + 1].Is("CUBE"))) continue;
            var kind = t[i + 1].T.ToUpperInvariant();
            int d = 0, g = -1;
            for (int k = i - 1; k >= 0; k--)
            {
                if (t[k].IsOp(")")) d++; else if (t[k].IsOp("(")) { if (d == 0) break; d--; }
                else if (d == 0 && t[k].Is("BY") && k > 0 && t[k - 1].Is("GROUP")) { g = k; break; }
            }
            if (g < 0) continue;
            t.RemoveRange(i, 2);
            t.Insert(i, Raw(")"));
            t.Insert(g + 1, Raw(kind + " ("));
        }
    }

    /// <summary>SQL Server sorts NULL as the lowest value: NULLS FIRST ascending, NULLS LAST descending.</summary>
    static void OrderNulls(List<Tok> t)
    {
        for (int i = 0; i + 1 < t.Count; i++)
        {
            if (!t[i].Is("ORDER") || !t[i + 1].Is("BY")) continue;
            int d = 0, k = i + 2;
            for (; k <= t.Count; k++)
            {
                bool stop = k == t.Count;
                if (!stop)
                {
                    if (t[k].IsOp("(")) { d++; continue; }
                    if (t[k].IsOp(")")) { if (d == 0) stop = true; else { d--; continue; } }
                    else if (d == 0 && (t[k].IsOp(",") || t[k].IsOp(";") || (t[k].K == TK.Word && (Clause.Contains(t[k].T) || t[k].Is("OFFSET"))) || t[k].K == TK.Raw && t[k].T.StartsWith("LIMIT"))) stop = true;
                }
                if (!stop) continue;
                var prev = t[k - 1];
                t.Insert(k, Raw(prev.Is("DESC") ? "NULLS LAST" : "NULLS FIRST"));
                k++;
                if (k >= t.Count || !t[k].IsOp(",")) break;
            }
            i = k;
        }
    }

    static int SelectEnd(List<Tok> t, int from)
    {
        int d = 0;
        for (int k = from; k < t.Count; k++)
        {
            if (t[k].IsOp("(")) d++;
            else if (t[k].IsOp(")")) { if (d == 0) return k; d--; }
            else if (d == 0 && (t[k].Is("UNION") || t[k].Is("EXCEPT") || t[k].Is("INTERSECT") || t[k].IsOp(";"))) return k;
        }
        return t.Count;
    }

    /// <summary>Per SELECT: TOP n → LIMIT n, T-SQL alias forms, names for unnamed columns.</summary>
    static void Selects(List<Tok> t, Rewritten rw)
    {
        int noname = 0;
        for (int i = 0; i < t.Count; i++)
        {
            if (!t[i].Is("SELECT")) continue;
            int p = i + 1;
            if (p < t.Count && (t[p].Is("DISTINCT") || t[p].Is("ALL"))) p++;
            string limit = null;
            if (p < t.Count && t[p].Is("TOP"))
            {
                int q = p + 1;
                if (t[q].IsOp("(")) { int e = Match(t, q); limit = Emit(t, q, e + 1); q = e + 1; }
                else { limit = Emit(t, q, q + 1); q++; }
                // PERCENT is dropped, so TOP 10 PERCENT returns at most 10 rows rather than ten
                // percent of them.
                if (q < t.Count && t[q].Is("PERCENT")) q++;
                // WITH TIES is dropped, so the extra rows that SQL Server adds when they tie with
                // the last row on the ORDER BY values are cut off by the LIMIT.
                if (q + 1 < t.Count && t[q].Is("WITH") && t[q + 1].Is("TIES")) q += 2;
                t.RemoveRange(p, q - p);
                if (p < t.Count && t[p].Is("DISTINCT")) p++;
            }
            // select list: items up to a clause keyword at this depth
            int d = 0, end = t.Count;
            for (int k = p; k < t.Count; k++)
            {
                if (t[k].IsOp("(")) d++;
                else if (t[k].IsOp(")")) { if (d == 0) { end = k; break; } d--; }
                else if (d == 0 && (t[k].K == TK.Word && Clause.Contains(t[k].T) || t[k].IsOp(";"))) { end = k; break; }
            }
            var items = new List<(int s, int e)>();
            d = 0; int st = p;
            for (int k = p; k < end; k++)
            {
                if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) d--;
                else if (d == 0 && t[k].IsOp(",")) { items.Add((st, k)); st = k + 1; }
            }
            if (st < end) items.Add((st, end));
            for (int n = items.Count - 1; n >= 0; n--)
            {
                var (s, e) = items[n];
                int len = e - s;
                if (len <= 0) continue;
                // 'alias' = expr  |  alias = expr
                if (len > 2 && (t[s].K == TK.Str || t[s].IsName) && t[s + 1].IsOp("="))
                {
                    var alias = t[s].T; rw.SelectNames.TryAdd(alias.ToLowerInvariant(), alias);
                    var expr = t.GetRange(s + 2, len - 2);
                    t.RemoveRange(s, len);
                    expr.Add(Raw("AS " + Ident(alias)));
                    t.InsertRange(s, expr);
                    end += 1 - 2;
                    continue;
                }
                // expr AS 'alias' | expr 'alias' | expr AS alias | expr alias
                var last = t[e - 1];
                bool hasAs = len >= 3 && t[e - 2].Is("AS");
                if (last.K == TK.Str && (hasAs || len >= 2 && OperandEnd(t[e - 2])))
                {
                    rw.SelectNames.TryAdd(last.T.ToLowerInvariant(), last.T);
                    t[e - 1] = Raw(Ident(last.T));
                    if (!hasAs) { t.Insert(e - 1, Raw("AS")); end++; }
                    continue;
                }
                if (last.IsName && (hasAs || (len >= 2 && OperandEnd(t[e - 2]) && !t[e - 2].IsOp("."))) && !(len == 1))
                {
                    if (!(last.K == TK.Word && (last.Is("END") && !hasAs)))
                    {
                        rw.SelectNames.TryAdd(last.T.ToLowerInvariant(), last.T);
                        if (!hasAs) { t.Insert(e - 1, Raw("AS")); end++; }
                        continue;
                    }
                }
                // plain column reference (maybe parenthesised, maybe qualified): its name as written
                int a = s, b = e - 1;
                while (a < b && t[a].IsOp("(") && t[b].IsOp(")") && Match(t, a) == b) { a++; b--; }
                bool colref = true;
                for (int k = a; k <= b; k++) if (!((k - a) % 2 == 0 ? (t[k].IsName || t[k].IsOp("*")) : t[k].IsOp("."))) colref = false;
                if (a == b && t[a].K == TK.Word && (t[a].Is("NULL") || t[a].Is("CURRENT_TIMESTAMP"))) colref = false;
                if (colref) { if (t[b].IsName) rw.SelectNames.TryAdd(t[b].T.ToLowerInvariant(), t[b].T); continue; }
                if (t[i + 1].Is("INTO") == false)
                {
                    // Each unnamed column gets a generated name such as __noname1, where SQL
                    // Server leaves the column name empty.
                    t.Insert(e, Raw("AS \"__noname" + (++noname) + "\""));
                    end++;
                }
            }
            if (limit != null)
            {
                int q = SelectEnd(t, i + 1);
                t.Insert(q, Raw("LIMIT " + limit));
            }
        }
    }

    /// <summary>UPDATE t SET t.col = ... → SET col = ...</summary>
    static void UpdateSet(List<Tok> t)
    {
        int set = t.FindIndex(x => x.Is("SET")); if (set < 0) return;
        int d = 0; bool atItem = true;
        for (int k = set + 1; k < t.Count; k++)
        {
            if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) d--;
            else if (d == 0 && (t[k].Is("WHERE") || t[k].Is("FROM"))) break;
            else if (d == 0 && t[k].IsOp(",")) { atItem = true; continue; }
            if (atItem && d == 0)
            {
                int j = k; while (j + 2 < t.Count && t[j].IsName && t[j + 1].IsOp(".") && t[j + 2].IsName) j += 2;
                if (j > k && j + 1 < t.Count && t[j + 1].IsOp("=")) t.RemoveRange(k, j - k);
                atItem = false;
            }
        }
    }

    /// <summary>UPDATE t SET ... OUTPUT deleted.c [WHERE ...] → the rows as they stood before the update,
    /// read and locked by the same statement that updates them.</summary>
    static bool OutputDeleted(List<Tok> t, Rewritten rw)
    {
        int o = t.FindIndex(x => x.Is("OUTPUT")), set = t.FindIndex(x => x.Is("SET"));
        if (o < 0 || set < 0) return false;
        int w = t.FindIndex(o, x => x.Is("WHERE")); if (w < 0) w = t.Count;
        string table = Emit(t, 1, set), where = Emit(t, w);
        rw.Sql.Add($"WITH deleted AS (SELECT * FROM {table} {where} FOR UPDATE), updated AS ({Emit(t, 0, o)} {where}) SELECT {Emit(t, o + 1, w)} FROM deleted");
        rw.CurCmd = 0xC1;
        return true;
    }

    /// <summary>INSERT without a column list leaves out the identity column, as in SQL Server; an INSERT
    /// naming the identity column moves the identity on past the ids it gives.</summary>
    static void Identity(List<Tok> t, Rewritten rw, Func<string, List<(string name, bool identity)>> columns)
    {
        int i = 2;
        if (i >= t.Count || !(t[i].IsName || t[i].K == TK.Raw)) return;
        int j = i; while (j + 2 < t.Count && t[j + 1].IsOp(".") && (t[j + 2].IsName || t[j + 2].K == TK.Raw)) j += 2;
        var table = Emit(t, i, j + 1);
        var cols = columns?.Invoke(table);
        if (cols == null || !cols.Any(c => c.identity)) return;
        var idCol = cols.First(c => c.identity).name;
        int k = j + 1;
        if (k < t.Count && t[k].IsOp("(") && !(k + 1 < t.Count && (t[k + 1].Is("SELECT") || t[k + 1].Is("WITH"))))
        {
            int e = Match(t, k);
            // SQL Server rejects an explicit identity value with error 544 unless SET
            // IDENTITY_INSERT is ON for the table. Here the INSERT is allowed and only the table
            // is recorded.
            for (int q = k + 1; q < e; q++) if (t[q].IsName && t[q].T.Equals(idCol, StringComparison.OrdinalIgnoreCase)) rw.IdentityTable = table;
            return;
        }
        if (k < t.Count && t[k].Is("DEFAULT")) return;
        t.Insert(k, Raw("(" + string.Join(", ", cols.Where(c => !c.identity).Select(c => Ident(c.name))) + ")"));
    }

    // ---------------------------------------------------------------- DDL
    static string TableName(List<Tok> t, ref int i, Rewritten rw)
    {
        int s = i; while (i + 2 < t.Count && t[i + 1].IsOp(".") && (t[i + 2].IsName)) i += 2;
        var last = t[i];
        if (last.IsName) { rw.Declared.Add((last.T.ToLowerInvariant(), last.T)); rw.DeclTable = last.T.ToLowerInvariant(); }
        var name = Emit(t, s, i + 1); i++;
        return name;
    }

    static string ColumnDef(List<Tok> t, int s, int e, Rewritten rw)
    {
        // name type [options]
        var name = t[s].T; rw.Declared.Add((rw.DeclTable + "." + name.ToLowerInvariant(), name));
        var sb = new StringBuilder(Ident(name));
        int j = s + 1;
        // SQL Server computes such a column when it is read unless it is PERSISTED, and gives it
        // the type of its expression. Here it is always a stored text column.
        if (j < e && t[j].Is("AS")) return sb + " " + "text GENERATED ALWAYS AS " + Emit(t, j + 1, e) + " STORED";
        j = ReadType(t, j, out var tn, out var args);
        sb.Append(' ').Append(PgType(tn, args, true));
        var rest = new List<Tok>();
        for (int k = j; k < e; k++)
        {
            var x = t[k];
            if (x.Is("IDENTITY"))
            {
                string seed = "1", inc = "1";
                if (k + 1 < e && t[k + 1].IsOp("(")) { int m = Match(t, k + 1); var parts = Emit(t, k + 2, m).Split(','); seed = parts[0].Trim().Replace(" ", ""); if (parts.Length > 1) inc = parts[1].Trim().Replace(" ", ""); k = m; }
                rest.Add(Raw($"GENERATED BY DEFAULT AS IDENTITY (START WITH {seed} INCREMENT BY {inc})"));
                continue;
            }
            if (x.Is("ROWGUIDCOL") || x.Is("CLUSTERED") || x.Is("NONCLUSTERED") || x.Is("SPARSE")) continue;
            if (x.Is("NOT") && k + 2 < e && t[k + 1].Is("FOR") && t[k + 2].Is("REPLICATION")) { k += 2; continue; }
            // The named collation is dropped, so the column keeps citext's case-insensitive
            // comparison even where the collation given is case-sensitive.
            if (x.Is("COLLATE")) { k++; continue; }
            rest.Add(x);
        }
        Functions(rest);
        if (rest.Count > 0) sb.Append(' ').Append(Emit(rest));
        return sb.ToString();
    }

    static List<Tok> TableConstraint(List<Tok> t, int s, int e)
    {
        var r = new List<Tok>();
        for (int k = s; k < e; k++)
        {
            var x = t[k];
            if (x.Is("CLUSTERED") || x.Is("NONCLUSTERED")) continue;
            if (x.Is("WITH") && k + 1 < e && t[k + 1].IsOp("(")) { k = Match(t, k + 1); continue; }
            if (x.Is("WITH") && k + 1 < e && (t[k + 1].Is("CHECK") || t[k + 1].Is("NOCHECK"))) { k++; continue; }
            if (x.Is("ON") && k + 1 < e && t[k + 1].T.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase)) { k++; continue; }
            if ((x.Is("ASC") || x.Is("DESC"))) continue;
            if (x.Is("NOT") && k + 2 < e && t[k + 1].Is("FOR") && t[k + 2].Is("REPLICATION")) { k += 2; continue; }
            r.Add(x);
        }
        return r;
    }

    static bool IsConstraintStart(Tok x) => x.Is("CONSTRAINT") || x.Is("PRIMARY") || x.Is("UNIQUE") || x.Is("FOREIGN") || x.Is("CHECK") || x.Is("INDEX");

    static void CreateTable(List<Tok> t, Rewritten rw)
    {
        int i = 2; var name = TableName(t, ref i, rw);
        if (i >= t.Count || !t[i].IsOp("(")) throw new SqlError(102, "Incorrect syntax near the table name.", 15);
        int close = Match(t, i);
        var parts = new List<string>(); int d = 0, st = i + 1;
        for (int k = i + 1; k <= close; k++)
        {
            if (t[k].IsOp("(")) d++;
            else if (t[k].IsOp(")")) { if (d == 0) { if (k > st) parts.Add(Element(t, st, k, rw)); break; } d--; }
            else if (d == 0 && t[k].IsOp(",")) { if (k > st) parts.Add(Element(t, st, k, rw)); st = k + 1; }
        }
        rw.Sql.Add($"CREATE TABLE {name} ({string.Join(", ", parts.Where(p => p != null))})");
    }

    static string Element(List<Tok> t, int s, int e, Rewritten rw)
    {
        if (t[s].Is("CONSTRAINT") && s + 1 < e) rw.Declared.Add((t[s + 1].T.ToLowerInvariant(), t[s + 1].T));
        // An inline INDEX element yields null and is left out of CREATE TABLE, so no index is
        // made, whereas SQL Server creates it with the table.
        return IsConstraintStart(t[s]) && t[s].K == TK.Word ? (t[s].Is("INDEX") ? null : Emit(TableConstraint(t, s, e))) : ColumnDef(t, s, e, rw);
    }

    static void AlterTable(List<Tok> t, Rewritten rw)
    {
        int i = 2; var name = TableName(t, ref i, rw);
        rw.Declared.Clear();
        int j = i;
        // With WITH NOCHECK, SQL Server does not test existing rows against the added constraint.
        // Here the clause is skipped, so PostgreSQL checks the existing rows and fails if any
        // break the constraint.
        if (j < t.Count && t[j].Is("WITH") && j + 1 < t.Count && (t[j + 1].Is("CHECK") || t[j + 1].Is("NOCHECK"))) j += 2;
        if (j >= t.Count) return;
        // In SQL Server, NOCHECK CONSTRAINT turns the constraint off. Here no SQL is produced, so
        // the constraint stays enforced.
        if (t[j].Is("CHECK") || t[j].Is("NOCHECK")) return; // (re-)enabling a constraint: PostgreSQL always checks
        if (t[j].Is("ADD"))
        {
            var parts = new List<string>(); int d = 0, st = j + 1;
            for (int k = j + 1; k <= t.Count; k++)
            {
                if (k == t.Count || (d == 0 && t[k].IsOp(",")) || (k < t.Count && t[k].IsOp(";")))
                {
                    if (k > st)
                    {
                        int f = -1; for (int q = st; q < k; q++) if (t[q].Is("FOR")) f = q;
                        int df = t.FindIndex(st, k - st, x => x.Is("DEFAULT"));
                        if (df >= 0 && f > df && t[st].Is("CONSTRAINT"))   // CONSTRAINT n DEFAULT (x) FOR col
                        {
                            var dflt = t.GetRange(df + 1, f - df - 1); Functions(dflt);
                            parts.Add($"ALTER COLUMN {Ident(t[f + 1].T)} SET DEFAULT {Emit(dflt)}");
                        }
                        else parts.Add(IsConstraintStart(t[st]) ? "ADD " + Emit(TableConstraint(t, st, k)) : "ADD COLUMN " + ColumnDef(t, st, k, rw));
                    }
                    st = k + 1; if (k < t.Count && t[k].IsOp(";")) break; continue;
                }
                if (t[k].IsOp("(")) d++; else if (t[k].IsOp(")")) d--;
            }
            rw.Sql.Add($"ALTER TABLE {name} {string.Join(", ", parts)}");
            return;
        }
        if (t[j].Is("ALTER") && j + 1 < t.Count && t[j + 1].Is("COLUMN"))
        {
            var col = Ident(t[j + 2].T);
            int k = ReadType(t, j + 3, out var tn, out var args);
            var pg = PgType(tn, args, true);
            var sql = $"ALTER TABLE {name} ALTER COLUMN {col} TYPE {pg} USING {col}::{pg}";
            if (k + 1 < t.Count && t[k].Is("NOT") && t[k + 1].Is("NULL")) sql += $", ALTER COLUMN {col} SET NOT NULL";
            else if (k < t.Count && t[k].Is("NULL")) sql += $", ALTER COLUMN {col} DROP NOT NULL";
            rw.Sql.Add(sql); return;
        }
        if (t[j].Is("DROP") && j + 1 < t.Count && !t[j + 1].Is("CONSTRAINT") && !t[j + 1].Is("COLUMN")) t.Insert(j + 1, new Tok(TK.Word, "COLUMN"));
        rw.Sql.Add($"ALTER TABLE {name} " + Emit(TableConstraint(t, j, t.Count)));
    }

    static void CreateIndex(List<Tok> t, Rewritten rw)
    {
        // CREATE [UNIQUE] [CLUSTERED|NONCLUSTERED] INDEX name ON table (cols) [INCLUDE (...)] [WHERE ...] [WITH (...)] [ON fg]
        int ix = t.FindIndex(x => x.Is("INDEX"));
        bool unique = t.Take(ix).Any(x => x.Is("UNIQUE"));
        var idx = Ident(t[ix + 1].T);
        int on = ix + 2; if (!t[on].Is("ON")) throw new SqlError(102, $"Incorrect syntax near '{t[on].T}'.", 15);
        int p = on + 1; var table = TableName(t, ref p, rw); rw.Declared.Clear();
        int close = Match(t, p);
        var cols = Emit(t, p, close + 1);
        bool dropExisting = false; string include = "";
        // A filter written as WHERE after the column list is not carried over, so the index covers
        // every row. A UNIQUE filtered index then also enforces uniqueness on rows that SQL
        // Server's filter leaves out.
        for (int k = close + 1; k < t.Count; k++)
        {
            if (t[k].Is("INCLUDE") && t[k + 1].IsOp("(")) { int m = Match(t, k + 1); include = " INCLUDE " + Emit(t, k + 1, m + 1); k = m; }
            else if (t[k].Is("WITH") && k + 1 < t.Count && t[k + 1].IsOp("("))
            {
                int m = Match(t, k + 1);
                for (int q = k + 2; q + 2 < m + 1; q++) if (t[q].Is("DROP_EXISTING") && t[q + 1].IsOp("=") && t[q + 2].Is("ON")) dropExisting = true;
                k = m;
            }
        }
        if (dropExisting) rw.Sql.Add($"DROP INDEX {idx}");
        rw.Sql.Add($"CREATE {(unique ? "UNIQUE " : "")}INDEX {idx} ON {table} {cols}{include}");
    }

    static void DropIndex(List<Tok> t, Rewritten rw)
    {
        // DROP INDEX name ON table | DROP INDEX table.name
        int i = 2; bool ifExists = t[i].Is("IF") && t[i + 1].Is("EXISTS"); if (ifExists) i += 2;
        string name = t[i].T;
        if (i + 2 < t.Count && t[i + 1].IsOp(".")) name = t[i + 2].T;
        // Any table name, whether after ON or before the dot, is dropped. PostgreSQL finds the
        // index by its name alone, while SQL Server looks for it on the named table.
        rw.Sql.Add($"DROP INDEX {(ifExists ? "IF EXISTS " : "")}{Ident(name)}");
    }

    // ---------------------------------------------------------------- values
    /// <summary>A parameter or variable value as a PostgreSQL literal (strings stay of unknown type, so
    /// PostgreSQL converts them to the type the context wants, as SQL Server's implicit conversion does).</summary>
    public static string Literal(Val v)
    {
        if (v.Value == null || v.Value is DBNull) return "NULL";
        var ci = CultureInfo.InvariantCulture;
        switch (v.Value)
        {
            case bool b: return b ? "'1'" : "'0'";
            case int or long or short or byte:
                {
                    var s = Convert.ToInt64(v.Value).ToString(ci);
                    return v.Type switch { "bigint" => $"CAST({s} AS bigint)", "smallint" or "tinyint" => $"CAST({s} AS smallint)", _ => s.StartsWith("-") ? "(" + s + ")" : s };
                }
            case decimal m: { var s = m.ToString(ci); return s.StartsWith("-") ? "(" + s + ")" : s; }
            case double or float: { var s = Convert.ToDouble(v.Value).ToString("R", ci); return $"CAST('{s}' AS double precision)"; }
            case DateTime dt:
                return v.Type == "date" ? $"CAST('{dt:yyyy-MM-dd}' AS date)" : $"CAST('{dt.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", ci).TrimEnd('.')}' AS timestamp)";
            case TimeSpan ts: return $"CAST('{ts}' AS time)";
            case Guid g: return Quote(g.ToString());
            case byte[] bin: return "'\\x" + Convert.ToHexString(bin) + "'::bytea";
            default: return Quote(Session.AsText(v.Value));
        }
    }
}
