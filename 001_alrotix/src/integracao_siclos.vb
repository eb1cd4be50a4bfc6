''' <summary>
''' Reads the victim and occurrence details of one occurrence through Acesso_Dados and returns what
''' its ExecuteReader produces. AdicionaParametro binds each identifier as a named parameter instead
''' of placing it in the SQL text.
''' </summary>
Public Class integracao_siclos
    Public Shared Function Busca_Dados_Vitima(strocorrenciaID As String, strVitimaID As String)
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "select  ocorrenciaid, VitimaNM, Sexo, NascimentoDT " &
                          "from Vitimas where ocorrenciaID = @ocorrenciaID and VitimaID = @VitimaID"
        AdicionaParametro(cmd, "@ocorrenciaID", strocorrenciaID)
        AdicionaParametro(cmd, "@VitimaID", strVitimaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function Busca_Dados_Ocorrencia(strocorrenciaID As String)
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "select  municipioID, estadoID " &
                          "from ocorrencia where ocorrenciaID = @ocorrenciaID"
        AdicionaParametro(cmd, "@ocorrenciaID", strocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Private Shared Sub AdicionaParametro(cmd As Data.Common.DbCommand, nome As String, valor As String)
        Dim p As Data.Common.DbParameter = cmd.CreateParameter()
        p.ParameterName = nome
        ' Unlike the listas_selecao helper, this one passes Nothing through as it is rather than
        ' turning it into an empty string.
        p.Value = valor
        cmd.Parameters.Add(p)
    End Sub

End Class
