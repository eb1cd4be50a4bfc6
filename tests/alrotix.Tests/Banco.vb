Imports System.Data.SqlClient

''' <summary>
''' Rows the tests make for themselves, written straight to the database the site uses.
''' </summary>
Public Module Banco

    Public ReadOnly Property Conexao As String
        Get
            Return System.Configuration.ConfigurationManager.ConnectionStrings("SQLConnectionString").ConnectionString
        End Get
    End Property

    ''' <summary>Runs a statement; parameters are given as name, value pairs.</summary>
    Public Function Executa(sql As String, ParamArray valores() As Object) As Integer
        Using cn As New SqlConnection(Conexao), cmd = Comando(cn, sql, valores)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Valor(sql As String, ParamArray valores() As Object) As Object
        Using cn As New SqlConnection(Conexao), cmd = Comando(cn, sql, valores)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A new occurrence id as the code makes them: yyMMdd plus a 4-digit counter.</summary>
    Public Function NovaOcorrenciaID() As Long
        Static contador As Integer = New Random().Next(1000, 9000)
        contador += 1
        Return CLng(Date.Now.ToString("yyMMdd") & (contador Mod 10000).ToString("0000"))
    End Function

    Private Function Comando(cn As SqlConnection, sql As String, valores() As Object) As SqlCommand
        cn.Open()
        Dim cmd As New SqlCommand(sql, cn)
        For i = 0 To valores.Length - 2 Step 2
            cmd.Parameters.AddWithValue(CStr(valores(i)), If(valores(i + 1), DBNull.Value))
        Next
        Return cmd
    End Function

End Module
