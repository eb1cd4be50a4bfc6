''' <summary>
''' Inserts one OperadoresLogs row at login, with the server-clock time as yyyy/MM/dd HH:mm:ss text
''' in both LogIniDT and MovimentacaoDTHR. It returns whatever ExecuteNoneQuery returns.
''' </summary>
Public Class usuario_log_entrada
    Public Shared Function UsuarioLogEntrada(ByVal usuarioID As String, ByVal IP As String) As Integer

        Dim cmd = Acesso_Dados.CreateCommand
        ' MovimentacaoDTHR is the column that sair.Sair and usuario_sair.UsuarioSair sort on to
        ' find the newest row to stamp with LogSaiDT.
        cmd.CommandText = " insert into OperadoresLogs " + _
                        "(OperadorID, LogIniDT, IP, MovimentacaoDTHR) " + _
                        "VALUES (@usuarioID,'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "',@IP, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(cmd, "@usuarioID", usuarioID)
        AdicionaParametro(cmd, "@IP", IP)

        Return Acesso_Dados.ExecuteNoneQuery(cmd)
    End Function

    Private Shared Sub AdicionaParametro(ByVal cmd As System.Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim prm = cmd.CreateParameter
        prm.ParameterName = nome
        prm.Value = If(valor, String.Empty)
        cmd.Parameters.Add(prm)
    End Sub
End Class
