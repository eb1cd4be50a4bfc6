Public Class integracao_siclos
    Public Shared Function Busca_Dados_Vitima(strocorrenciaID As String, strVitimaID As String)
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "select  ocorrenciaid, VitimaNM, Sexo, NascimentoDT " &
                          "from Vitimas where ocorrenciaID ='" & strocorrenciaID & "' and VitimaID = " & strVitimaID
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function Busca_Dados_Ocorrencia(strocorrenciaID As String)
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "select  municipioID, estadoID " &
                          "from ocorrencia where ocorrenciaID ='" & strocorrenciaID & "'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

End Class
