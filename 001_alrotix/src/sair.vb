''' <summary>
''' Handles operator exit. Sair runs one batch that clears Logado and Operador_Ramal, deletes the
''' OperadoresLogados row, and stamps LogSaiDT on the operator's newest OperadoresLogs row.
''' Tratamento_Trava_Ocorrencia clears read marks on routing rows that are not finished.
''' </summary>
Public Class sair
    Public Shared Sub Sair(ByVal usuarioID As Integer)
        Dim cmd = Acesso_Dados.CreateCommand

        ' The exit time is the web server clock formatted as yyyy/MM/dd HH:mm:ss. It goes only on
        ' the log row with the latest MovimentacaoDTHR.
        cmd.CommandText = "Update OperadoresDados Set Logado = 0, Operador_Ramal=null Where OperadorID = " & usuarioID & " " & _
                          "delete From OperadoresLogados Where OperadorID = " & usuarioID & " " & _
                          "UPDATE  OperadoresLogs " & _
                          "SET LogSaiDT = '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "' WHERE OperadorID = " & usuarioID & " AND MovimentacaoDTHR =(SELECT  TOP 1 MovimentacaoDTHR FROM OperadoresLogs WHERE OperadorID = " & usuarioID & " ORDER BY MovimentacaoDTHR DESC)"
        Acesso_Dados.ExecuteNoneQuery(cmd)
    End Sub
    Public Shared Sub Tratamento_Trava_Ocorrencia(ByVal usuarioID As Integer)
        Dim cmd = Acesso_Dados.CreateCommand
        ' Resets LeituraDTHR on this operator's rows that were read but have no DestinoDTHR.
        cmd.CommandText = "update PosicaoOcorrencias set leituradthr = null where  leituradthr  IS not null and DestinoDTHR is null and OperadorID=" & usuarioID
        Acesso_Dados.ExecuteNoneQuery(cmd)
    End Sub

End Class
