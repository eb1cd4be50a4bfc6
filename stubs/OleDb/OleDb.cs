// Stands in for OLE DB on Mono. Mono's System.Data.OleDb types throw NotImplementedException,
// so RelatGeral_Ocorrencia.aspx.vb (which names OleDbConnection, OleDbDataAdapter and
// OleDbCommand unqualified under "Imports System.Data.OleDb") would fail. These classes live in
// the GLOBAL namespace on purpose: VB binds an unqualified type name to the file's own namespace
// (alrotix) or the global namespace before it looks at any Imports, so the page picks these up
// without a change to its code. They carry only the members that page calls and hand the work
// to System.Data.SqlClient against the same server, binding "?" markers by position as OLE DB
// does (the parameter names given to AddWithValue are ignored).

using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;

/// <summary>Holds an OLE DB style connection string and turns it into a SqlClient one.</summary>
public sealed class OleDbConnection
{
    private readonly string _connectionString;

    public OleDbConnection(string connectionString)
    {
        _connectionString = connectionString;
    }

    internal SqlConnection CreateSqlConnection()
    {
        return new SqlConnection(ToSqlClient(_connectionString));
    }

    /// <summary>
    /// The SqlClient connection string for an OLE DB one. Keys SqlClient does not know
    /// (Provider=, OLE DB Services=, ...) are dropped; an already SqlClient string passes as it
    /// is. A value that names no server (empty, or a bare DSN name) falls back to the
    /// SQLConnectionString entry of Web.config.
    /// </summary>
    internal static string ToSqlClient(string oleDb)
    {
        var sql = new SqlConnectionStringBuilder();
        bool dropped = false;
        if (!string.IsNullOrWhiteSpace(oleDb) && oleDb.IndexOf('=') >= 0)
        {
            var source = new DbConnectionStringBuilder();
            source.ConnectionString = oleDb;
            foreach (string key in source.Keys)
            {
                if (string.Equals(key, "provider", StringComparison.OrdinalIgnoreCase))
                {
                    dropped = true;
                    continue;
                }
                try { sql[key] = source[key]; }
                catch (ArgumentException) { dropped = true; /* OLE DB-only keyword */ }
                catch (FormatException) { dropped = true; /* value SqlClient cannot take */ }
            }
        }
        if (string.IsNullOrEmpty(sql.DataSource))
        {
            var entry = ConfigurationManager.ConnectionStrings["SQLConnectionString"];
            if (entry != null && !string.IsNullOrEmpty(entry.ConnectionString))
                return entry.ConnectionString;
        }
        // Already a SqlClient connection string: used as it is.
        return dropped ? sql.ConnectionString : oleDb;
    }

}

/// <summary>One OLE DB style parameter: its name is kept but only its position counts.</summary>
public sealed class OleDbParameter
{
    internal OleDbParameter(string parameterName, object value)
    {
        ParameterName = parameterName;
        Value = value;
    }

    public string ParameterName { get; private set; }
    public object Value { get; private set; }
}

/// <summary>The parameters of an <see cref="OleDbCommand"/>, in the order of the "?" markers.</summary>
public sealed class OleDbParameterCollection : List<OleDbParameter>
{
    public OleDbParameter AddWithValue(string parameterName, object value)
    {
        var p = new OleDbParameter(parameterName, value);
        Add(p);
        return p;
    }
}

/// <summary>An OLE DB style command: text with "?" markers, a connection and positional parameters.</summary>
public sealed class OleDbCommand
{
    private readonly OleDbParameterCollection _parameters = new OleDbParameterCollection();

    public OleDbCommand(string cmdText, OleDbConnection connection)
    {
        CommandText = cmdText;
        Connection = connection;
    }

    public string CommandText { get; set; }
    public OleDbConnection Connection { get; set; }
    public OleDbParameterCollection Parameters { get { return _parameters; } }

    /// <summary>
    /// Builds the SqlClient command: every "?" outside quotes, brackets and comments becomes
    /// @p1, @p2, ... and is bound to the parameter at the same position.
    /// </summary>
    internal SqlCommand CreateSqlCommand(SqlConnection connection)
    {
        string text = ReplaceMarkers(CommandText ?? string.Empty, out _);
        var cmd = new SqlCommand(text, connection);
        for (int i = 0; i < _parameters.Count; i++)
            cmd.Parameters.AddWithValue("@p" + (i + 1), _parameters[i].Value ?? DBNull.Value);
        return cmd;
    }

    internal static string ReplaceMarkers(string sql, out int count)
    {
        var sb = new StringBuilder(sql.Length + 16);
        count = 0;
        int i = 0;
        while (i < sql.Length)
        {
            char c = sql[i];
            if (c == '\'' || c == '"' || c == '[')
            {
                char close = c == '[' ? ']' : c;
                int j = i + 1;
                while (j < sql.Length)
                {
                    if (sql[j] == close)
                    {
                        if (j + 1 < sql.Length && sql[j + 1] == close) { j += 2; continue; }
                        break;
                    }
                    j++;
                }
                int end = Math.Min(j + 1, sql.Length);
                sb.Append(sql, i, end - i);
                i = end;
            }
            else if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-')
            {
                int j = sql.IndexOf('\n', i);
                int end = j < 0 ? sql.Length : j;
                sb.Append(sql, i, end - i);
                i = end;
            }
            else if (c == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
            {
                int j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                int end = j < 0 ? sql.Length : j + 2;
                sb.Append(sql, i, end - i);
                i = end;
            }
            else if (c == '?')
            {
                count++;
                sb.Append("@p").Append(count);
                i++;
            }
            else
            {
                sb.Append(c);
                i++;
            }
        }
        return sb.ToString();
    }
}

/// <summary>Fills DataSet tables through SqlClient from its <see cref="SelectCommand"/>.</summary>
public sealed class OleDbDataAdapter
{
    public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection)
    {
        SelectCommand = new OleDbCommand(selectCommandText, selectConnection);
    }

    public OleDbCommand SelectCommand { get; set; }

    /// <summary>
    /// As DbDataAdapter.Fill: opens and closes the connection itself, creates srcTable on first
    /// use and afterwards appends rows to it. Returns the number of rows added.
    /// </summary>
    public int Fill(DataSet dataSet, string srcTable)
    {
        if (SelectCommand == null) throw new InvalidOperationException("SelectCommand is not set.");
        if (SelectCommand.Connection == null) throw new InvalidOperationException("SelectCommand.Connection is not set.");
        using (var connection = SelectCommand.Connection.CreateSqlConnection())
        using (var cmd = SelectCommand.CreateSqlCommand(connection))
        using (var adapter = new SqlDataAdapter(cmd))
        {
            return adapter.Fill(dataSet, srcTable);
        }
    }
}
