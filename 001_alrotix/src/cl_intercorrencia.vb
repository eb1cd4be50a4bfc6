Imports System.Web.UI.WebControls


''' <summary>
''' Shared list-and-edit helpers for Intercorrencias: a paged search by IntercorrenciaDS, a filtered
''' count, fetch by IntercorrenciaID, update and insert.
''' </summary>
Public Class cl_intercorrencia

    Private Shared Sub adiciona_parametro(ByVal cmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nome
        parametro.Value = If(valor, "")
        cmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' Trims the text and removes one outer pair of single quotes, turning each inner '' into '.
    ''' The result is bound as DBNull when it is empty or reads NULL in any casing. For example,
    ''' "'O''x'" becomes "O'x", and "  ''  " becomes DBNull.
    ''' </summary>
    Private Shared Sub adiciona_parametro_data(ByVal cmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nome
        Dim texto As String = If(valor, "").Trim()
        If texto.Length >= 2 AndAlso texto.StartsWith("'") AndAlso texto.EndsWith("'") Then
            texto = texto.Substring(1, texto.Length - 2).Replace("''", "'")
        End If
        If texto = "" OrElse String.Equals(texto, "NULL", StringComparison.OrdinalIgnoreCase) Then
            parametro.Value = DBNull.Value
        Else
            parametro.Value = texto
        End If
        cmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' Returns Object because it has no As clause, which is why callers append .ToString. Row is
    ''' computed over the rows left after the WHERE the caller adds, ordered by IntercorrenciaDS.
    ''' Only RegAtivo 1 reads ATIVO.
    ''' </summary>
    Shared Function strSQL()
        Return " SELECT " & _
              "  ROW_NUMBER() OVER(ORDER BY IntercorrenciaDS ASC) AS Row, " & _
              "IntercorrenciaID, " & _
              "IntercorrenciaDS, " & _
              " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO , " & _
              "AtivacaoDT, " & _
              "InativacaoDT " & _
              "FROM Intercorrencias (nolock) "
    End Function

    ''' <summary>
    ''' Pages through matches. TOP takes its size from VALOR in the first row of
    ''' cl_geral.intNumeroRegistroPagina, and the start is tb.row &gt;= nlinha. With a size of 20
    ''' and nlinha 1, it returns rows 1 to 20. The filter is a substring LIKE, so an empty filtro
    ''' lists all non-NULL descriptions.
    ''' </summary>
    Public Shared Function busca_intercorrencia(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0).Item("VALOR") & " tb.* FROM ( " & _
                            strSQL.ToString & " WHERE IntercorrenciaDS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha & " order by IntercorrenciaDS asc"
        adiciona_parametro(cmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Counts rows with the same filter as busca_intercorrencia, giving the total that the paging
    ''' works against.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT count(*) as valor " & _
              " FROM ( " & _
                strSQL.ToString & " WHERE IntercorrenciaDS LIKE '%' + @filtro + '%') AS tb"
        adiciona_parametro(cmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT *  FROM  Intercorrencias (nolock) WHERE IntercorrenciaID =@codigo"
        adiciona_parametro(cmd, "@codigo", x)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Updates the description, RegAtivo and both dates of one IntercorrenciaID. Date text passes
    ''' through adiciona_parametro_data, so an empty value or NULL stores NULL.
    ''' </summary>
    Public Shared Function atualizaregistro(ByVal x As String, descricao As String, regAtivo As String, ativacaoDT As String, inativacaoDT As String) As Integer
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "UPDATE Intercorrencias SET IntercorrenciaDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT  WHERE IntercorrenciaID =@codigo"
        adiciona_parametro(cmd, "@descricao", descricao)
        adiciona_parametro_data(cmd, "@ativacaoDT", ativacaoDT)
        adiciona_parametro_data(cmd, "@inativacaoDT", inativacaoDT)
        adiciona_parametro(cmd, "@regAtivo", regAtivo)
        adiciona_parametro(cmd, "@codigo", x)
        Return Acesso_Dados.ExecuteNoneQuery(cmd)
    End Function

    ''' <summary>
    ''' No ID column is written. AtivacaoDT is the current server clock, formatted yyyy/MM/dd
    ''' HH:mm:ss into the SQL text. InativacaoDT is left unset.
    ''' </summary>
    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String) As Integer
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "INSERT INTO Intercorrencias (IntercorrenciaDS, RegAtivo, AtivacaoDT) VALUES (@descricao, @regAtivo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        adiciona_parametro(cmd, "@descricao", descricao)
        adiciona_parametro(cmd, "@regAtivo", regativo)
        Return Acesso_Dados.ExecuteNoneQuery(cmd)
    End Function
End Class
