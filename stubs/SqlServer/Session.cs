// Stands in for SQL Server: one client session — splits a T-SQL batch into statements
// (ScriptDom), keeps variables and procedures, runs each statement on PostgreSQL and
// turns the answers into result sets, counts and errors as SQL Server gives them.
using System.Globalization;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Npgsql;

namespace SqlServerStandIn;

public sealed class Server
{
    public string PgConn;
    public string DefaultDb = "alrotix";
}

public sealed class Session : IDisposable
{
    readonly Server server;
    readonly NpgsqlConnection pg;
    readonly string loginDb;
    string db;
    bool noCount;
    long rowCount;
    static readonly ConcurrentProcs Procs = new();

    public Session(Server s, string database)
    {
        server = s; loginDb = database;
        pg = new NpgsqlConnection(s.PgConn + ";Include Error Detail=true");
        pg.Open();
        Use(database);
    }

    public void Dispose() => pg.Dispose();

    /// <summary>
    /// sp_reset_connection in SQL Server also drops temporary tables and resets the other session
    /// settings. Here only NOCOUNT, an open client transaction and the current database are put
    /// back.
    /// </summary>
    public void Reset() { noCount = false; if (transaction != 0) Run("ROLLBACK"); transaction = 0; if (db != loginDb) Use(loginDb); }

    long transaction, transactions;

    /// <summary>Transaction manager request: 5 begins, 7 commits and 8 rolls back the client's
    /// transaction as a PostgreSQL transaction; others are accepted. Inside it a failed statement
    /// undoes only itself (a savepoint), as in SQL Server.</summary>
    public void Transaction(int request, TokenWriter tw)
    {
        // Only requests 5, 7 and 8 do anything. Any other transaction manager request, such as a
        // savepoint request, gets a DONE token and nothing else. SQL Server would carry such a
        // request out.
        if (request == 5) { Run("BEGIN"); tw.EnvTransaction(8, transaction = ++transactions); }
        else if (request == 7 || request == 8) { Run(request == 7 ? "COMMIT" : "ROLLBACK"); tw.EnvTransaction((byte)(request + 2), transaction); transaction = 0; }
        tw.Done(0, 0, 0);
    }

    void Run(string sql) { using var c = new NpgsqlCommand(sql, pg); c.ExecuteNonQuery(); }

    void Use(string database)
    {
        var schema = database.ToLowerInvariant();
        using (var c = new NpgsqlCommand("SELECT 1 FROM pg_namespace WHERE nspname = $1", pg))
        {
            c.Parameters.Add(new NpgsqlParameter { Value = schema });
            if (c.ExecuteScalar() == null)
                throw new SqlError(4060, $"Cannot open database \"{database}\" requested by the login. The login failed.", 11);
        }
        using (var c = new NpgsqlCommand($"SET search_path TO {Rewrite.Ident(schema)}, tsql, public", pg)) c.ExecuteNonQuery();
        db = schema;
    }

    public static string AsText(object v) => v switch
    {
        null => null,
        string s => s,
        DateTime dt => dt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
        IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
        _ => v.ToString()
    };

    // ------------------------------------------------------------------ entry points
    sealed class Scope
    {
        public Dictionary<string, Val> Vars = new(StringComparer.OrdinalIgnoreCase);
        public bool Returned;
    }

    public void RunBatch(string sql, Dictionary<string, Val> pars, TokenWriter tw)
    {
        var scope = new Scope();
        if (pars != null) foreach (var kv in pars) scope.Vars[kv.Key] = kv.Value;
        var script = Parse(sql);
        foreach (var batch in script.Batches)
            if (!RunList(batch.Statements, sql, scope, tw)) break;
        if (!tw.InProc) tw.Done(tw.Failed ? TokenWriter.DONE_ERROR : (ushort)0, 0, 0);
    }

    public void RunRpc(string name, List<(string name, Val val)> pars, TokenWriter tw)
    {
        var bare = ProcName(name);
        if (bare == "sp_reset_connection") { Reset(); return; }
        if (bare == "sp_executesql")
        {
            if (pars.Count == 0) throw new SqlError(201, "Procedure or function 'sp_executesql' expects parameter '@statement', which was not supplied.");
            var stmt = Session.AsText(pars[0].val.Value) ?? "";
            var vars = new Dictionary<string, Val>(StringComparer.OrdinalIgnoreCase);
            var decl = pars.Count > 1 ? ParseParamDecl(Session.AsText(pars[1].val.Value)) : new List<(string, string)>();
            for (int i = 2; i < pars.Count; i++)
            {
                var pn = pars[i].name;
                if (string.IsNullOrEmpty(pn) && i - 2 < decl.Count) pn = decl[i - 2].Item1;
                if (!pn.StartsWith("@")) pn = "@" + pn;
                vars[pn] = pars[i].val;
            }
            foreach (var (dn, _) in decl) if (!vars.ContainsKey(dn)) throw new SqlError(8178, $"The parameterized query '({Session.AsText(pars[1].val.Value)})' expects the parameter '{dn}', which was not supplied.");
            RunBatch(stmt, vars, tw);
            return;
        }
        var args = pars.Select(p => (p.name, (object)p.val)).ToList();
        CallProc(name, args, tw);
    }

    static string ProcName(string name)
    {
        var parts = name.Split('.').Select(p => p.Trim().Trim('[', ']', '"')).Where(p => p.Length > 0).ToArray();
        return parts.Length == 0 ? "" : parts[^1].ToLowerInvariant();
    }

    static List<(string, string)> ParseParamDecl(string decl)
    {
        var r = new List<(string, string)>();
        if (string.IsNullOrWhiteSpace(decl)) return r;
        var toks = Rewrite.Tokenize(decl); int d = 0; string cur = null; var ty = "";
        foreach (var t in toks)
        {
            if (t.IsOp("(")) d++; else if (t.IsOp(")")) d--;
            if (d == 0 && t.IsOp(",")) { if (cur != null) r.Add((cur, ty.Trim())); cur = null; ty = ""; continue; }
            if (t.K == TK.Var && cur == null) cur = t.T; else ty += " " + t.T;
        }
        if (cur != null) r.Add((cur, ty.Trim()));
        return r;
    }

    static TSqlScript Parse(string sql)
    {
        var parser = new TSql160Parser(true);
        var frag = parser.Parse(new StringReader(sql), out var errors);
        if (errors.Count > 0)
        {
            var e = errors[0];
            throw new SqlError(102, e.Message.StartsWith("Incorrect syntax") ? e.Message : $"Incorrect syntax: {e.Message} (line {e.Line})", 15);
        }
        return (TSqlScript)frag;
    }

    // ------------------------------------------------------------------ statements
    bool RunList(IEnumerable<TSqlStatement> list, string text, Scope scope, TokenWriter tw)
    {
        foreach (var st in list)
        {
            if (scope.Returned) return false;
            if (!RunOne(st, text, scope, tw)) return false;
        }
        return true;
    }

    static string Text(TSqlFragment f, string text) => f == null ? null : text.Substring(f.StartOffset, f.FragmentLength);

    /// <summary>Runs one statement; false when the batch must stop (batch-aborting error).</summary>
    bool RunOne(TSqlStatement st, string text, Scope scope, TokenWriter tw)
    {
        try
        {
            switch (st)
            {
                case BeginEndBlockStatement b: return RunList(b.StatementList.Statements, text, scope, tw);
                // BEGIN, COMMIT and ROLLBACK TRANSACTION inside a batch only report done here. SQL
                // Server starts, commits or rolls back a transaction and changes @@TRANCOUNT. In
                // this stub a real transaction exists only through the transaction manager
                // requests handled by Transaction.
                case BeginTransactionStatement: case CommitTransactionStatement: case RollbackTransactionStatement:
                    tw.StatementDone(0, 0, false); return true;
                case DeclareVariableStatement dv:
                    foreach (var d in dv.Declarations)
                    {
                        var type = Text(d.DataType, text).Trim().ToLowerInvariant();
                        scope.Vars[d.VariableName.Value] = new Val(type, null);
                        if (d.Value != null) scope.Vars[d.VariableName.Value] = Eval(Text(d.Value, text), type, scope);
                    }
                    return true;
                case SetVariableStatement sv:
                    {
                        var name = sv.Variable.Name;
                        var type = scope.Vars.TryGetValue(name, out var old) ? old.Type : "nvarchar";
                        var expr = Text(sv.Expression, text);
                        if (sv.AssignmentKind != AssignmentKind.Equals)
                            expr = $"{name} {sv.AssignmentKind switch { AssignmentKind.AddEquals => "+", AssignmentKind.SubtractEquals => "-", AssignmentKind.MultiplyEquals => "*", _ => "/" }} ({expr})";
                        scope.Vars[name] = Eval(expr, type, scope);
                        return true;
                    }
                case IfStatement ifs:
                    {
                        var v = Eval($"CASE WHEN {Text(ifs.Predicate, text)} THEN 1 ELSE 0 END", "int", scope);
                        var branch = Convert.ToInt32(v.Value) == 1 ? ifs.ThenStatement : ifs.ElseStatement;
                        return branch == null || RunOne(branch, text, scope, tw);
                    }
                // The RETURN value is ignored. SQL Server sends it to the caller as the
                // procedure's return status.
                case ReturnStatement: scope.Returned = true; return false;
                case PrintStatement ps:
                    tw.Info(0, AsText(Eval(Text(ps.Expression, text), "nvarchar", scope).Value) ?? "", 0, false); return true;
                case PredicateSetStatement ps when ps.Options.HasFlag(SetOptions.NoCount):
                    noCount = ps.IsOn; return true;
                // IDENTITY_INSERT is tracked here neither per table nor per session. ON does
                // nothing, and OFF only moves the identity sequence past the current maximum. SQL
                // Server keeps the setting and checks it on inserts that give explicit identity
                // values.
                case SetIdentityInsertStatement sii:
                    if (!sii.IsOn) SyncIdentity(Rewrite.Emit(Rewrite.Tokenize(Text(sii.Table, text))));
                    return true;
                // These SET statements are accepted and ignored. In SQL Server, SET ROWCOUNT caps
                // the rows a statement touches, the isolation level changes locking, and SET
                // XACT_ABORT ON makes an error abort the batch and roll the transaction back.
                case SetOnOffStatement: case SetCommandStatement: case SetTransactionIsolationLevelStatement: case SetRowCountStatement: return true;
                case UseStatement us: Use(us.DatabaseName.Value); tw.EnvChange(1, us.DatabaseName.Value, db); return true;
                case CreateProcedureStatement cp: SaveProc(cp.ProcedureReference.Name, Text(st, text), false); tw.StatementDone(0, 0, false); return true;
                case CreateOrAlterProcedureStatement cap: SaveProc(cap.ProcedureReference.Name, Text(st, text), true); tw.StatementDone(0, 0, false); return true;
                case AlterProcedureStatement ap: SaveProc(ap.ProcedureReference.Name, Text(st, text), true); tw.StatementDone(0, 0, false); return true;
                case DropProcedureStatement dp:
                    foreach (var o in dp.Objects) DropProc(o.BaseIdentifier.Value, dp.IsIfExists);
                    tw.StatementDone(0, 0, false); return true;
                case ExecuteStatement ex: return Exec(ex, text, scope, tw);
                case SelectStatement sel when sel.QueryExpression is QuerySpecification qs && qs.SelectElements.Count > 0 && qs.SelectElements.All(e => e is SelectSetVariable):
                    {
                        var vars = qs.SelectElements.Cast<SelectSetVariable>().ToList();
                        var sql = "SELECT " + string.Join(", ", vars.Select(v => Text(v.Expression, text))) + " " +
                                  text.Substring(vars[^1].StartOffset + vars[^1].FragmentLength, st.StartOffset + st.FragmentLength - vars[^1].StartOffset - vars[^1].FragmentLength);
                        var rs = Query(sql, scope, out _);
                        if (rs != null && rs.Rows.Count > 0)
                            for (int i = 0; i < vars.Count; i++)
                            {
                                var vn = vars[i].Variable.Name;
                                scope.Vars[vn] = new Val(scope.Vars.TryGetValue(vn, out var o) ? o.Type : "nvarchar", rs.Rows[^1][i]);
                            }
                        rowCount = rs?.Rows.Count ?? 0;
                        tw.StatementDone(0xC1, rowCount, !noCount);
                        return true;
                    }
                default:
                    return Plain(Text(st, text), scope, tw);
            }
        }
        catch (SqlError e)
        {
            tw.Error(e);
            tw.Done((ushort)(TokenWriter.DONE_ERROR | TokenWriter.DONE_MORE), 0, 0);
            return StatementLevel(e.Number);
        }
    }

    // errors after which SQL Server goes on with the next statement of the batch
    static bool StatementLevel(int n) => n is 2627 or 2601 or 547 or 515 or 512 or 8134 or 8152 or 2714 or 1913 or 1911 or 7999 or 50000 or 3701;

    Tok Subst(Tok t, Scope scope, Func<string> empty = null)
    {
        if (t.K == TK.Var)
        {
            if (!scope.Vars.TryGetValue(t.T, out var v)) throw new SqlError(137, $"Must declare the scalar variable \"{t.T}\".", 15);
            return new Tok(TK.Raw, empty != null && v.Value is "" ? empty() : Rewrite.Literal(v));
        }
        return new Tok(TK.Raw, t.T.ToUpperInvariant() switch
        {
            "@@IDENTITY" => "tsql.scope_identity()",
            "@@ROWCOUNT" => rowCount.ToString(CultureInfo.InvariantCulture),
            "@@VERSION" => "tsql.version()",
            "@@SPID" => "pg_backend_pid()",
            "@@ERROR" or "@@TRANCOUNT" => "0",
            "@@SERVERNAME" => "'SQLSTANDIN'",
            "@@LANGUAGE" => "'us_english'",
            _ => throw new SqlError(137, $"Must declare the scalar variable \"{t.T}\".", 15)
        });
    }

    Val Eval(string expr, string type, Scope scope)
    {
        var rs = Query("SELECT " + expr, scope, out _);
        var v = rs != null && rs.Rows.Count > 0 ? rs.Rows[0][0] : null;
        if (v is DBNull) v = null;
        // keep the declared type: strings stay strings, numbers numbers
        if (v != null && (type.Contains("char") || type.Contains("text"))) v = AsText(v is bool b ? (b ? 1 : 0) : v);
        else if (v is string s && (type.StartsWith("int") || type == "bigint" || type == "smallint" || type == "tinyint")) v = long.Parse(s.Trim(), CultureInfo.InvariantCulture);
        else if (v is string s2 && type.StartsWith("date")) v = DateTime.Parse(s2, CultureInfo.InvariantCulture);
        return new Val(type, v);
    }

    /// <summary>Runs a statement that returns rows (used for expressions and SELECT @v = ...).</summary>
    ResultSet Query(string sql, Scope scope, out Rewritten rw)
    {
        var toks = Rewrite.Tokenize(sql);
        rw = Rewrite.Statement(toks, t => Subst(t, scope), db, Columns);
        ResultSet last = null;
        foreach (var s in rw.Sql) last = Execute(s, rw, sql, scope, out _) ?? last;
        return last;
    }

    /// <summary>Runs one rewritten statement. SQL Server converts an empty string to 0 where it meets a
    /// number (int column = N'', INSERT of N'' into int); PostgreSQL refuses ''. When it does (22P02) and
    /// the statement has ''-valued variables, PostgreSQL is asked which types it infers for them (each
    /// as a $n placeholder, PREPAREd) and the statement runs again with 0 for the numeric ones.</summary>
    ResultSet Execute(string pgSql, Rewritten rw, string sql, Scope scope, out long affected)
    {
        try { return Execute(pgSql, rw, out affected); }
        catch (SqlError e) when (e.PgState == "22P02" && rw.Sql.Count == 1 && EmptyAsZero(sql, scope) is { } again)
        { return Execute(again, rw, out affected); }
    }

    string EmptyAsZero(string sql, Scope scope)
    {
        int n = 0;
        var probe = Rewrite.Statement(Rewrite.Tokenize(sql), t => Subst(t, scope, () => "$" + ++n), db, Columns);
        if (n == 0 || probe.Sql.Count != 1) return null;
        string[] types;
        try
        {
            using (var c = new NpgsqlCommand("PREPARE tsql_probe AS " + probe.Sql[0], pg)) c.ExecuteNonQuery();
            using (var c = new NpgsqlCommand("SELECT parameter_types::text[] FROM pg_prepared_statements WHERE name = 'tsql_probe'; DEALLOCATE tsql_probe", pg))
                types = (string[])c.ExecuteScalar();
        }
        catch (PostgresException) { if (transaction != 0) Run("ROLLBACK TO SAVEPOINT tsql_statement"); return null; }
        if (types.Length != n || !types.Any(Zero)) return null;
        int k = 0;
        return Rewrite.Statement(Rewrite.Tokenize(sql), t => Subst(t, scope, () => Zero(types[k++]) ? "0" : "''"), db, Columns).Sql[0];
    }

    // types to which SQL Server converts '' as 0 (decimal/numeric refuse it there too)
    static bool Zero(string pgType) => pgType is "integer" or "bigint" or "smallint" or "real" or "double precision" or "boolean";

    bool Plain(string sql, Scope scope, TokenWriter tw)
    {
        var toks = Rewrite.Tokenize(sql);
        if (toks.Count == 0) return true;
        var rw = Rewrite.Statement(toks, t => Subst(t, scope), db, Columns);
        if (rw.Declared.Count > 0) Catalog.Declare(pg, db, rw.Declared);
        if (rw.CurCmd == 0) TableColumns.Clear();
        if (rw.Sql.Count == 0) { tw.StatementDone(0, 0, false); return true; }
        foreach (var s in rw.Sql)
        {
            ResultSet rs; long affected;
            try { rs = Execute(s, rw, sql, scope, out affected); }
            catch (SqlError e) when (e.Number == 2714 && (s.StartsWith("CREATE INDEX", StringComparison.OrdinalIgnoreCase) || s.StartsWith("CREATE UNIQUE INDEX", StringComparison.OrdinalIgnoreCase)))
            {
                throw new SqlError(1913, $"The operation failed because an index or statistics with name{e.Message[(e.Message.IndexOf(" named") + 6)..e.Message.IndexOf(" in the database")]} already exists.");
            }
            if (rs != null)
            {
                tw.Result(rs); rowCount = rs.Rows.Count;
                tw.StatementDone(0xC1, rs.Rows.Count, !noCount);
            }
            else if (rw.CurCmd is 0xC3 or 0xC4 or 0xC5)
            {
                rowCount = Math.Max(affected, 0);
                if (rw.CurCmd == 0xC3 && rw.IdentityTable != null) SyncIdentity(rw.IdentityTable);
                tw.StatementDone(rw.CurCmd, rowCount, !noCount);
            }
            else { rowCount = 0; }
        }
        if (rw.CurCmd == 0) tw.StatementDone(0, 0, false);
        return true;
    }

    static readonly System.Collections.Concurrent.ConcurrentDictionary<string, List<(string, bool)>> TableColumns = new();

    /// <summary>Columns of a table in order, with which one is the identity column.</summary>
    List<(string name, bool identity)> Columns(string table)
    {
        var key = db + "|" + table;
        if (TableColumns.TryGetValue(key, out var cols)) return cols;
        cols = new();
        using var c = new NpgsqlCommand("SELECT attname, attidentity <> '' FROM pg_attribute WHERE attrelid = to_regclass($1) AND attnum > 0 AND NOT attisdropped ORDER BY attnum", pg);
        c.Parameters.Add(new NpgsqlParameter { Value = table });
        using (var r = c.ExecuteReader()) while (r.Read()) cols.Add((r.GetString(0), r.GetBoolean(1)));
        return TableColumns[key] = cols;
    }

    /// <summary>After rows with explicit ids go into an identity column, the next generated id follows them (as SQL Server does).</summary>
    void SyncIdentity(string table)
    {
        try
        {
            using var c = new NpgsqlCommand(@"SELECT a.attname FROM pg_attribute a WHERE a.attrelid = to_regclass($1) AND a.attidentity <> '' AND a.attnum > 0", pg);
            c.Parameters.Add(new NpgsqlParameter { Value = table });
            var col = c.ExecuteScalar() as string;
            if (col == null) return;
            var ci = Rewrite.Ident(col);
            using var s = new NpgsqlCommand($"SELECT setval(pg_get_serial_sequence($1, $2), m) FROM (SELECT max({ci}) AS m FROM {table}) x WHERE m IS NOT NULL", pg);
            s.Parameters.Add(new NpgsqlParameter { Value = table }); s.Parameters.Add(new NpgsqlParameter { Value = col });
            s.ExecuteNonQuery();
        }
        catch (PostgresException) { }
    }

    ResultSet Execute(string sql, Rewritten rw, out long affected)
    {
        affected = -1;
        try
        {
            if (transaction != 0) Run("SAVEPOINT tsql_statement");
            using var cmd = new NpgsqlCommand(sql, pg);
            cmd.CommandTimeout = 0;
            using var r = cmd.ExecuteReader();
            ResultSet last = null;
            do
            {
                if (r.FieldCount == 0) continue;
                var rs = new ResultSet();
                for (int i = 0; i < r.FieldCount; i++)
                {
                    var pgName = r.GetName(i);
                    var name = pgName.StartsWith("__noname") ? "" :
                        rw.SelectNames.TryGetValue(pgName, out var n) ? n :
                        rw.CatalogView == "sys" ? pgName : rw.CatalogView != null ? Catalog.Declared("", pgName) ?? pgName :
                        Catalog.Column(db, rw.TokenNames.Keys, pgName) ?? (rw.TokenNames.TryGetValue(pgName, out n) ? n : pgName);
                    rs.Cols.Add(new Col { Name = name, Kind = Kind(r.GetDataTypeName(i)) });
                }
                while (r.Read())
                {
                    var row = new object[r.FieldCount];
                    for (int i = 0; i < row.Length; i++)
                    {
                        object v;
                        try { v = r.IsDBNull(i) ? null : r.GetValue(i); }
                        catch (InvalidCastException) { v = r.GetProviderSpecificValue(i)?.ToString(); }
                        catch (OverflowException) { v = r.GetFieldValue<string>(i); }
                        row[i] = v;
                    }
                    rs.Rows.Add(row);
                }
                Shape(rs);
                last = rs;
            } while (r.NextResult());
            affected = r.RecordsAffected;
            return last;
        }
        catch (PostgresException e) { if (transaction != 0) Run("ROLLBACK TO SAVEPOINT tsql_statement"); var x = Translate(e); x.PgState = e.SqlState; throw x; }
        catch (NpgsqlException e) { throw new SqlError(50000, e.Message); }
    }

    static ColKind Kind(string pgType)
    {
        var t = pgType.ToLowerInvariant();
        if (t.Contains('.')) t = t[(t.LastIndexOf('.') + 1)..];
        if (t.StartsWith("numeric")) return ColKind.Decimal;
        if (t.StartsWith("timestamp")) return ColKind.DateTime;
        if (t.StartsWith("time")) return ColKind.Time;
        return t switch
        {
            "integer" or "int4" => ColKind.Int,
            "bigint" or "int8" => ColKind.BigInt,
            "smallint" or "int2" => ColKind.SmallInt,
            "boolean" or "bool" => ColKind.Bit,
            "double precision" or "float8" => ColKind.Float,
            "real" or "float4" => ColKind.Real,
            "date" => ColKind.Date,
            "uuid" => ColKind.Guid,
            "bytea" => ColKind.VarBinary,
            _ => ColKind.NVarChar
        };
    }

    /// <summary>Sizes nvarchar (max when long) and decimal precision/scale from the values.</summary>
    static void Shape(ResultSet rs)
    {
        for (int c = 0; c < rs.Cols.Count; c++)
        {
            var col = rs.Cols[c];
            if (col.Kind == ColKind.NVarChar)
            {
                foreach (var row in rs.Rows)
                {
                    if (row[c] != null && row[c] is not string) row[c] = AsText(row[c]);
                    if (row[c] is string s && s.Length > 4000) col.Max = true;
                }
            }
            else if (col.Kind == ColKind.VarBinary) col.Max = rs.Rows.Any(r => r[c] is byte[] b && b.Length > 8000);
            else if (col.Kind == ColKind.Decimal)
            {
                int scale = 0, intDigits = 1;
                foreach (var row in rs.Rows)
                    if (row[c] is decimal d)
                    {
                        scale = Math.Max(scale, d.Scale);
                        var ip = decimal.Truncate(Math.Abs(d)).ToString(CultureInfo.InvariantCulture).Length;
                        intDigits = Math.Max(intDigits, ip);
                    }
                if (rs.Rows.Count == 0) { col.Prec = 18; col.Scale = 0; }
                else { scale = Math.Min(scale, 38 - intDigits); col.Scale = (byte)scale; col.Prec = (byte)Math.Max(Math.Min(38, intDigits + scale), 18 > intDigits + scale ? 18 : intDigits + scale); if (col.Prec > 38) col.Prec = 38; }
            }
        }
    }

    static SqlError Translate(PostgresException e)
    {
        string obj = e.TableName ?? "", tbl = Catalog.Declared(e.SchemaName ?? "", obj) ?? obj, det = $" (PostgreSQL: {e.MessageText})";
        switch (e.SqlState)
        {
            case "23505":
                {
                    bool pk = e.ConstraintName != null && (e.ConstraintName.StartsWith("pk", StringComparison.OrdinalIgnoreCase) || e.ConstraintName.EndsWith("_pkey"));
                    var key = e.Detail != null && e.Detail.Contains(")=(") ? e.Detail[(e.Detail.IndexOf(")=(") + 2)..e.Detail.LastIndexOf(')')] + ")" : "";
                    return new SqlError(pk ? 2627 : 2601, pk
                        ? $"Violation of PRIMARY KEY constraint '{Catalog.Declared(e.SchemaName ?? "", e.ConstraintName ?? "") ?? e.ConstraintName}'. Cannot insert duplicate key in object 'dbo.{tbl}'. The duplicate key value is {key}."
                        : $"Cannot insert duplicate key row in object 'dbo.{tbl}' with unique index '{e.ConstraintName}'. The duplicate key value is {key}.");
                }
            case "23503": return new SqlError(547, $"The statement conflicted with the FOREIGN KEY constraint \"{e.ConstraintName}\". The conflict occurred in table \"dbo.{obj}\".{det}");
            case "23502": return new SqlError(515, $"Cannot insert the value NULL into column '{e.ColumnName}', table '{obj}'; column does not allow nulls. INSERT fails.");
            case "23514": return new SqlError(547, $"The statement conflicted with the CHECK constraint \"{e.ConstraintName}\".{det}");
            case "42P01": return new SqlError(208, $"Invalid object name{Quoted(e.MessageText)}.{det}");
            case "42703": return new SqlError(207, $"Invalid column name{Quoted(e.MessageText)}.{det}");
            case "42P07": return new SqlError(2714, $"There is already an object named{Quoted(e.MessageText)} in the database.{det}");
            case "42704": return new SqlError(3701, $"Cannot drop the object{Quoted(e.MessageText)}, because it does not exist or you do not have permission.{det}");
            case "42601": return new SqlError(102, $"Incorrect syntax.{det}", 15);
            case "42883": return new SqlError(195, $"A function or operator is not recognized for these argument types.{det}", 15);
            case "42702": return new SqlError(209, $"Ambiguous column name{Quoted(e.MessageText)}.{det}");
            case "42803": return new SqlError(8120, $"Column is invalid in the select list because it is not contained in either an aggregate function or the GROUP BY clause.{det}");
            case "22P02": case "22007": case "22008": case "22023":
                return new SqlError(e.MessageText.Contains("date") || e.MessageText.Contains("time") ? 241 : 245, $"Conversion failed when converting the value to the column's data type.{det}");
            case "22003": return new SqlError(8115, $"Arithmetic overflow error converting expression to data type.{det}");
            case "22001": return new SqlError(8152, $"String or binary data would be truncated.{det}");
            case "22012": return new SqlError(8134, "Divide by zero error encountered.");
            case "21000": return new SqlError(512, "Subquery returned more than 1 value. This is not permitted when the subquery follows =, !=, <, <= , >, >= or when the subquery is used as an expression.");
            default: return new SqlError(50000, $"{e.MessageText} ({e.SqlState})");
        }
    }

    static string Quoted(string msg)
    {
        int a = msg.IndexOf('"'), b = a >= 0 ? msg.IndexOf('"', a + 1) : -1;
        return a >= 0 && b > a ? " '" + msg.Substring(a + 1, b - a - 1) + "'" : "";
    }

    // ------------------------------------------------------------------ procedures
    void SaveProc(SchemaObjectName name, string definition, bool replace)
    {
        var lname = name.BaseIdentifier.Value.ToLowerInvariant();
        using var c = new NpgsqlCommand(replace
            ? "INSERT INTO tsql.procs VALUES ($1, $2, $3, $4) ON CONFLICT (schema_name, lname) DO UPDATE SET name = EXCLUDED.name, definition = EXCLUDED.definition"
            : "INSERT INTO tsql.procs VALUES ($1, $2, $3, $4)", pg);
        foreach (var v in new object[] { db, lname, name.BaseIdentifier.Value, definition }) c.Parameters.Add(new NpgsqlParameter { Value = v });
        try { c.ExecuteNonQuery(); }
        catch (PostgresException e) when (e.SqlState == "23505") { throw new SqlError(2714, $"There is already an object named '{name.BaseIdentifier.Value}' in the database."); }
        Procs.Remove(db, lname);
    }

    void DropProc(string name, bool ifExists)
    {
        using var c = new NpgsqlCommand("DELETE FROM tsql.procs WHERE schema_name = $1 AND lname = $2", pg);
        c.Parameters.Add(new NpgsqlParameter { Value = db }); c.Parameters.Add(new NpgsqlParameter { Value = name.ToLowerInvariant() });
        if (c.ExecuteNonQuery() == 0 && !ifExists) throw new SqlError(3701, $"Cannot drop the procedure '{name}', because it does not exist or you do not have permission.");
        Procs.Remove(db, name.ToLowerInvariant());
    }

    (ProcedureStatementBody body, string text) LoadProc(string lname)
    {
        var cached = Procs.Get(db, lname);
        if (cached.body != null) return cached;
        using var c = new NpgsqlCommand("SELECT definition FROM tsql.procs WHERE schema_name = $1 AND lname = $2", pg);
        c.Parameters.Add(new NpgsqlParameter { Value = db }); c.Parameters.Add(new NpgsqlParameter { Value = lname });
        var def = c.ExecuteScalar() as string;
        if (def == null) throw new SqlError(2812, $"Could not find stored procedure '{lname}'.");
        var body = Parse(def).Batches.SelectMany(b => b.Statements).OfType<ProcedureStatementBody>().First();
        Procs.Put(db, lname, (body, def));
        return (body, def);
    }

    /// <summary>Runs a stored procedure with the call's parameters (by name, or by position when unnamed).</summary>
    void CallProc(string name, List<(string name, object val)> args, TokenWriter tw)
    {
        var (body, text) = LoadProc(ProcName(name));
        var scope = new Scope();
        for (int i = 0; i < body.Parameters.Count; i++)
        {
            var p = body.Parameters[i];
            var pn = p.VariableName.Value; var type = Text(p.DataType, text).Trim().ToLowerInvariant();
            var given = args.FirstOrDefault(a => !string.IsNullOrEmpty(a.name) && ("@" + a.name.TrimStart('@')).Equals(pn, StringComparison.OrdinalIgnoreCase));
            if (given.name == null && i < args.Count && string.IsNullOrEmpty(args[i].name)) given = args[i];
            if (given.name != null || (i < args.Count && string.IsNullOrEmpty(args[i].name)))
            {
                var v = given.val as Val ?? new Val(type, given.val);
                scope.Vars[pn] = Coerce(v, type);
            }
            else if (p.Value != null) scope.Vars[pn] = Eval(Text(p.Value, text), type, scope);
            else throw new SqlError(201, $"Procedure or function '{body.ProcedureReference.Name.BaseIdentifier.Value}' expects parameter '{pn}', which was not supplied.");
        }
        bool inProc = tw.InProc; tw.InProc = true;
        bool savedNoCount = noCount;
        try { RunList(body.StatementList.Statements, text, scope, tw); }
        finally { tw.InProc = inProc; noCount = savedNoCount; }
    }

    /// <summary>A value passed for a parameter takes the parameter's declared type.</summary>
    static Val Coerce(Val v, string type)
    {
        if (v.Value == null) return new Val(type, null);
        try
        {
            if (type.StartsWith("date") || type == "smalldatetime")
                return new Val(type, v.Value is DateTime ? v.Value : DateTime.Parse(AsText(v.Value), CultureInfo.InvariantCulture));
            // Integer parameter types are widened to long with no range check. SQL Server raises
            // an arithmetic overflow error when a value falls outside the declared type, for
            // example 300 passed to a tinyint.
            if (type is "int" or "bigint" or "smallint" or "tinyint") return new Val(type, Convert.ToInt64(v.Value is bool b ? (b ? 1 : 0) : v.Value, CultureInfo.InvariantCulture));
            if (type.StartsWith("decimal") || type.StartsWith("numeric") || type.Contains("money")) return new Val(type, Convert.ToDecimal(v.Value, CultureInfo.InvariantCulture));
            if (type.Contains("char") || type.Contains("text")) return new Val(type, AsText(v.Value));
        }
        catch (FormatException) { throw new SqlError(8114, $"Error converting data type {v.Type} to {type}."); }
        return new Val(type, v.Value);
    }

    bool Exec(ExecuteStatement ex, string text, Scope scope, TokenWriter tw)
    {
        // EXEC of a string or of a procedure named by a variable (dynamic SQL) is refused here.
        // SQL Server runs it.
        if (ex.ExecuteSpecification.ExecutableEntity is not ExecutableProcedureReference pr || pr.ProcedureReference?.ProcedureReference == null)
            throw new SqlError(50000, "Only EXEC of a stored procedure is supported by the stand-in.");
        var name = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value;
        var args = new List<(string name, object val)>();
        foreach (var p in pr.Parameters)
        {
            // Each argument is evaluated once and passed by value. OUTPUT parameters never write
            // back to the caller's variables, whereas SQL Server copies them back when the
            // procedure ends.
            var v = Eval(Text(p.ParameterValue, text), "sql_variant", scope);
            args.Add((p.Variable?.Name, v.Value));
        }
        if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            RunRpc(name, args.Select(a => (a.name, new Val("nvarchar", a.val))).ToList(), tw);
            return !tw.Failed;
        }
        CallProc(name, args.Select(a => (a.name, (object)new Val(a.val is string ? "nvarchar" : "sql_variant", a.val))).ToList(), tw);
        return true;
    }
}

/// <summary>Parsed procedure bodies, per schema.</summary>
sealed class ConcurrentProcs
{
    readonly System.Collections.Concurrent.ConcurrentDictionary<(string, string), (ProcedureStatementBody, string)> map = new();
    public (ProcedureStatementBody body, string text) Get(string s, string n) => map.TryGetValue((s, n), out var v) ? v : default;
    public void Put(string s, string n, (ProcedureStatementBody, string) v) => map[(s, n)] = v;
    public void Remove(string s, string n) => map.TryRemove((s, n), out _);
}
