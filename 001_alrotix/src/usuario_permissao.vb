''' <summary>
''' Lists the AcessoCOD codes the operator's PerfilCod grants in CA_PerfilPermissaoPadrao, limited
''' to module 'ADM' and ACESSOTP 'E'. An unknown operator, or a profile with no such entries, gives
''' an empty table.
''' </summary>
Public Class usuario_permissao
    Public Shared Function UsuarioPermissao(ByVal usuarioID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT CA_PerfilPermissaoPadrao.AcessoCOD FROM OperadoresDados (nolock) INNER JOIN CA_PerfilPermissaoPadrao (nolock) ON OperadoresDados.PerfilCod = CA_PerfilPermissaoPadrao.PerfilCOD WHERE (OperadoresDados.OperadorID = @usuarioID) AND (CA_PerfilPermissaoPadrao.AcessoModulo = 'ADM') AND CA_PerfilPermissaoPadrao.ACESSOTP='E'"
        AdicionaParametro(cmd, "@usuarioID", usuarioID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Private Shared Sub AdicionaParametro(ByVal cmd As System.Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim prm = cmd.CreateParameter
        prm.ParameterName = nome
        prm.Value = If(valor, String.Empty)
        cmd.Parameters.Add(prm)
    End Sub
End Class
