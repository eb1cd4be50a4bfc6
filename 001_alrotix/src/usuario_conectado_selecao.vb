''' <summary>
''' Returns the LogDT of the operator's OperadoresLogados row. usuario_situacao.UsuarioSituacao
''' inserts that row and usuario_sair.UsuarioSair deletes it. An empty table means no such row
''' exists.
''' </summary>
Public Class usuario_conectado_selecao
    Public Shared Function UsuarioConectadoSelecao(ByVal usuarioID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT LogDT From OperadoresLogados (nolock) WHERE OperadorID=@usuarioID"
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
