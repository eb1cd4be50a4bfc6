''' <summary>
''' Looks up operators in OperadoresDados in two ways. UsuarioSeleciona finds active rows by
''' nickname and returns id, type, login flag, password column, access type, profile and nickname.
''' UsuarioSelecionaID finds a row by id and returns only the nickname. usuario_situacao chains the
''' two: the session id gives the nickname, and the nickname gives the full row.
''' </summary>
Public Class usuario_seleciona
    Public Shared Function UsuarioSeleciona(ByVal usuario As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT OperadoresDados.OperadorID, OperadoresDados.ProfisionalTP, OperadoresDados.Logado, OperadoresDados.Senha, OperadoresDados.AcessoTP, OperadoresDados.PerfilCod, OperadoresDados.OperadorApelido " & _
                          "FROM OperadoresDados (nolock) " & _
                          "WHERE OperadoresDados.OperadorApelido=@usuario and regativo='1'"
        AdicionaParametro(cmd, "@usuario", usuario)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' No regativo filter is applied here, so an inactive operator still resolves to a nickname.
    ''' </summary>
    Public Shared Function UsuarioSelecionaID(ByVal usuarioID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT OperadoresDados.OperadorApelido " + _
                          "FROM OperadoresDados (nolock) " + _
                          "WHERE OperadoresDados.OperadorID=@usuarioID"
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
