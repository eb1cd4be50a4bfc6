' Provides the same command helpers as the main data access class, bound to the second connection
' entry through conf_conexao_crsamu. CreateCommand returns a text command on a new, unopened
' connection, and each Execute method opens it, runs the command and closes it in Finally. Every
' error reaches the caller, so no method signals failure through its return value.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.Common

Public Class acesso_dados_crsamu

    Public Shared Function CreateCommand() As DbCommand
        Try
            Dim providerName = conf_conexao_crsamu.DbProviderName
            Dim connString = conf_conexao_crsamu.DbConnectionString
            ' GetFactory throws when the provider name is not registered, and that error is
            ' rethrown to the caller.
            Dim conn = DbProviderFactories.GetFactory(providerName).CreateConnection
            conn.ConnectionString = connString
            Dim cmd = conn.CreateCommand
            cmd.CommandType = CommandType.Text
            Return cmd
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function ExecuteReader(command As DbCommand) As DataTable
        Try
            command.Connection.Open()
            Dim reader = command.ExecuteReader
            Dim dt As New DataTable
            ' Load reads every row before Finally closes the connection, so the returned table
            ' stays usable without it.
            dt.Load(reader)
            reader.Close()
            Return dt
        Catch ex As Exception
            Throw
        Finally
            command.Connection.Close()
        End Try
    End Function

    Public Shared Function ExecuteNoneQuery(command As DbCommand) As Integer
        ' Stays -1 until the command has run; opening or running errors reach the caller.
        Dim res As Integer = -1
        Try
            command.Connection.Open()
            res = command.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            command.Connection.Close()
        End Try
        Return res
    End Function

    Public Shared Function ExecuteScalar(command As DbCommand) As String
        Dim res As String = ""
        Try
            command.Connection.Open()
            ' Returns the first column of the first row as text.
            res = command.ExecuteScalar().ToString()
        Catch ex As Exception
            Throw ex
        Finally
            command.Connection.Close()
        End Try
        Return res
    End Function

End Class
