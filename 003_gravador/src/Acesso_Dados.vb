' Builds database commands for any configured ADO.NET provider and runs them with a short-lived
' connection per call. CreateCommand takes the provider name and connection string from
' conf_Conexao and returns a command whose connection is still closed. Callers then set
' CommandText and parameters and pass the command to one of the Execute methods, which open the
' connection, run the command and close the connection in Finally.
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Common

Public Class Acesso_Dados
    Public Shared Function CreateCommand() As DbCommand
        Try
            Dim dbProviderName As String = conf_Conexao.DbProviderName
            Dim dbConnectionString As String = conf_Conexao.DbConnectionString

            ' The factory is looked up by the provider's invariant name, so the configured
            ' ProviderName decides which driver is used; a name that is not registered throws
            ' here.
            Dim factory As DbProviderFactory =
                DbProviderFactories.GetFactory(dbProviderName)
            Dim connection As DbConnection = factory.CreateConnection()
            connection.ConnectionString = dbConnectionString
            Dim command As DbCommand = connection.CreateCommand()
            command.CommandType = CommandType.Text
            Return command
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Shared Function ExecuteReader(ByVal command As DbCommand) As DataTable
        Try
            command.Connection.Open()
            Dim reader As DbDataReader = command.ExecuteReader()
            Dim dt As New DataTable()
            ' Load copies every row before Finally closes the connection, so the returned table
            ' stays usable afterwards.
            dt.Load(reader)
            reader.Close()
            Return dt
        Catch ex As Exception
            Throw
        Finally
            command.Connection.Close()
        End Try
    End Function
    Public Shared Function ExecuteNoneQuery(ByVal command As DbCommand) As Integer
        Dim dr As Integer = -1
        Try
            command.Connection.Open()
            dr = command.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            command.Connection.Close()
        End Try
        Return dr
    End Function
    Public Shared Function ExecuteScalar(ByVal command As DbCommand) As String
        Dim dr As String = ""
        Try
            command.Connection.Open()
            ' A DBNull result becomes an empty string, while a query that returns no row gives
            ' Nothing, and ToString then throws.
            dr = command.ExecuteScalar.ToString
            Return dr
        Catch ex As Exception
            Throw ex
        Finally
            command.Connection.Close()
        End Try
    End Function

End Class
