' Wraps provider-neutral ADO.NET commands for the main database. CreateCommand builds a text
' command on a new, unopened connection configured by conf_Conexao. The caller fills in the text
' and parameters, then passes the command to one Execute method, which opens the connection and
' closes it again in Finally.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.Common

Public Class Acesso_Dados

    Public Shared Function CreateCommand() As DbCommand
        Try
            Dim providerName = conf_Conexao.DbProviderName
            Dim connString = conf_Conexao.DbConnectionString
            Dim conn = DbProviderFactories.GetFactory(providerName).CreateConnection
            conn.ConnectionString = connString
            Dim cmd = conn.CreateCommand
            cmd.CommandType = CommandType.Text
            Return cmd
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' On any error, the command text is passed to TraceX and Nothing is returned instead of a
    ''' table, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function ExecuteReader(command As DbCommand) As DataTable
        Try
            command.Connection.Open()
            Dim reader = command.ExecuteReader
            Dim dt As New DataTable
            dt.Load(reader)
            reader.Close()
            Return dt
        Catch ex As Exception
            ' Log exception...
            TraceX("ExecuteReader - " & command.CommandText)
        Finally
            command.Connection.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns -1 when opening or running fails, because errors are traced here rather than thrown.
    ''' </summary>
    Public Shared Function ExecuteNoneQuery(command As DbCommand) As Integer
        Dim res As Integer = -1
        Try
            command.Connection.Open()
            res = command.ExecuteNonQuery()
        Catch ex As Exception
            TraceX("ExecuteNoneQuery - " & command.CommandText)
        Finally
            command.Connection.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Unlike the two methods above, errors reach the caller. The first column of the first row
    ''' comes back as text.
    ''' </summary>
    Public Shared Function ExecuteScalar(command As DbCommand) As String
        Dim res As String = ""
        Try
            command.Connection.Open()
            res = command.ExecuteScalar().ToString()
        Catch ex As Exception
            Throw ex
        Finally
            command.Connection.Close()
        End Try
        Return res
    End Function

End Class
