Imports System.Data.SqlClient

''' <summary>
''' SqlClient connections on the "SQLConnectionString" entry, for the classes that run their
''' commands through SqlCommand at once.
''' </summary>
Public Class Conexao

    Public Shared Function strconexao() As String
        Return conf_Conexao.DbConnectionString
    End Function

    ''' <summary>
    ''' The connection comes back already open; the caller closes it.
    ''' </summary>
    Public Shared Function AbreConexao() As SqlConnection
        Dim cn As New SqlConnection(strconexao())
        cn.Open()
        Return cn
    End Function

End Class
