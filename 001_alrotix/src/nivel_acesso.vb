''' <summary>
''' Looks up an operator's access type for one item in one module in two queries: first the
''' operator's profile code from OperadoresDados, then that profile's default permission row in
''' CA_PerfilPermissaoPadrao, returning "N" when either query finds no row.
''' </summary>
Public Class nivel_acesso

    Public Shared Function NivelAcesso(ByVal usuarioID As String, ByVal item As String, ByVal modulo As String) As String

        Dim Comando As Common.DbCommand
        Dim tabela As DataTable
        Comando = Acesso_Dados.CreateCommand
        Dim perfil As Integer
        Dim retorno As String
        Dim parametro As Common.DbParameter
        Comando.CommandText = "Select PerfilCod From OperadoresDados where OperadorID= @usuarioID"
        parametro = Comando.CreateParameter
        parametro.ParameterName = "@usuarioID"
        ' A Nothing id is bound as an empty string.
        parametro.Value = If(usuarioID, String.Empty)
        Comando.Parameters.Add(parametro)
        tabela = Acesso_Dados.ExecuteReader(Comando)

        If tabela.Rows.Count > 0 Then
            ' If several rows match, only the first one's profile code is used.
            perfil = CInt(tabela.Rows(0).Item("PerfilCod"))
            tabela.Clear()
            ' The same command object is reused, so the earlier @usuarioID parameter is removed
            ' before @item and @modulo are added.
            Comando.Parameters.Clear()
            ' The profile code comes from CInt, so only an integer's text is joined into the SQL.
            Comando.CommandText = "Select AcessoTP FROM CA_PerfilPermissaoPadrao WHERE PerfilCod=" & CStr(perfil) & " AND AcessoCOD=@item and AcessoModulo=@modulo"
            parametro = Comando.CreateParameter
            parametro.ParameterName = "@item"
            parametro.Value = If(item, String.Empty)
            Comando.Parameters.Add(parametro)
            parametro = Comando.CreateParameter
            parametro.ParameterName = "@modulo"
            parametro.Value = If(modulo, String.Empty)
            Comando.Parameters.Add(parametro)
            tabela = Acesso_Dados.ExecuteReader(Comando)
            If tabela.Rows.Count > 0 Then
                ' The stored AcessoTP value from the first matching row is returned as is.
                retorno = CStr(tabela.Rows(0).Item("AcessoTP"))
            Else
                retorno = "N"
            End If

            tabela.Clear()
        Else
            ' An unknown operator gets the same "N" as a missing permission row.
            retorno = "N"
            tabela.Clear()
        End If

        Return (retorno)


    End Function


End Class
