''' <summary>
''' Architecture of the web server and of the database server, shown on the login page.
''' </summary>
Public Class IsArchitecture

    Public Shared Function InternalCheckIsWow64() As Boolean
        Return Environment.Is64BitOperatingSystem
    End Function

    ''' <summary>
    ''' "64-bits" or "32-bits", read from the database server's @@VERSION text.
    ''' </summary>
    Public Shared Function verificaVersaoDB() As String
        Dim cn = Conexao.AbreConexao()
        Try
            Dim cmd As New SqlClient.SqlCommand("SELECT @@VERSION", cn)
            If cmd.ExecuteScalar().ToString.Contains("64") Then
                Return "64-bits"
            End If
            Return "32-bits"
        Finally
            cn.Close()
        End Try
    End Function

End Class
