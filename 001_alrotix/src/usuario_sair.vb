''' <summary>
''' Ends an operator's session with two commands run in order. The first sets Logado to 0. The
''' second batch stamps LogSaiDT on the operator's newest OperadoresLogs row by MovimentacaoDTHR,
''' then deletes the OperadoresLogados row. The method returns only the second command's
''' ExecuteNoneQuery result.
''' </summary>
Public Class usuario_sair
        Public Shared Function UsuarioSair(ByVal usuarioID As String) As Integer

            Dim cmd = Acesso_Dados.CreateCommand
            Dim cmd2 = Acesso_Dados.CreateCommand

            cmd2.CommandText = " UPDATE dbo.OperadoresDados SET OperadoresDados.Logado = 0 WHERE OperadoresDados.OperadorID = @usuarioID"
            AdicionaParametro(cmd2, "@usuarioID", usuarioID)
            Acesso_Dados.ExecuteNoneQuery(cmd2)

            cmd.CommandText = "UPDATE  OperadoresLogs " & _
                            "SET LogSaiDT = '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "' WHERE  MovimentacaoDTHR =(SELECT  TOP 1 MovimentacaoDTHR FROM OperadoresLogs WHERE OperadorID = @usuarioID ORDER BY MovimentacaoDTHR DESC) AND OperadorID = @usuarioID " & _
                              "delete From OperadoresLogados Where OperadorID =@usuarioID"
            ' Parameters belong to a single command, so @usuarioID is added to cmd again even
            ' though cmd2 already has it.
            AdicionaParametro(cmd, "@usuarioID", usuarioID)

            Return Acesso_Dados.ExecuteNoneQuery(cmd)


        End Function

        Private Shared Sub AdicionaParametro(ByVal cmd As System.Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
            Dim prm = cmd.CreateParameter
            prm.ParameterName = nome
            prm.Value = If(valor, String.Empty)
            cmd.Parameters.Add(prm)
        End Sub
    End Class
