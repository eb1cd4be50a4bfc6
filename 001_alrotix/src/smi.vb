Public Class smi
    Public Shared Function smi_verifica_mensagens(ByVal strOperadorID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = " SELECT * from SERVICO_MENSAGENS_INSTANTANEAS where (DE_OPERADORID = @operadorID or PARA_OPERADORID = @operadorID) and REQUISICAO_STATUS is not null"
        AdicionaParametro(cmd, "@operadorID", strOperadorID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Binds a string parameter, sending Nothing as an empty string.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal cmd As System.Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim prm = cmd.CreateParameter
        prm.ParameterName = nome
        prm.Value = If(valor, String.Empty)
        cmd.Parameters.Add(prm)
    End Sub
End Class
