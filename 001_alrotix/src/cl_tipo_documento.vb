Option Explicit On


''' <summary>
''' Lists with paging, reads, updates and inserts rows of TBS_Orgao_Emissor_Doc_Identidade. All work
''' goes through Acesso_Dados commands with named parameters.
''' </summary>
Public Class cl_tipo_documento
    ''' <summary>
    ''' Callers append their WHERE to this same SELECT. ROW_NUMBER is computed after that filter, so
    ''' matching rows are numbered from 1 in Orgao_Emissor order. A RegAtivo of 1 shows 'ATIVO'; any
    ''' other value, including NULL, shows 'INATIVO'.
    ''' </summary>
    Public Shared Function strSQL()
        strSQL = " SELECT   ROW_NUMBER() OVER(ORDER BY Orgao_Emissor ASC) AS Row, Cod, Orgao_Emissor, " & _
                    " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO " & _
                    ",  AtivacaoDT, InativacaoDT FROM TBS_Orgao_Emissor_Doc_Identidade (nolock) "
    End Function
    Public Shared Function busca_tipo_documento(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' With a VALOR of 10 and nlinha 11, the result is the ten rows numbered 11 to 20, sorted
        ' by name. An empty filter becomes LIKE '%%', which matches every non-NULL name.
        cmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina.Rows(0)("VALOR") & " tb.* FROM ( " & strSQL.ToString & " WHERE Orgao_Emissor LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha & " order by Orgao_Emissor asc"
        AdicionaParametro(cmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Counts the rows matching the same filter, for the page total.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT count(*) as valor  FROM ( " & strSQL.ToString & " WHERE Orgao_Emissor LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(cmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT *  FROM  TBS_Orgao_Emissor_Doc_Identidade (nolock) WHERE Cod = @cod"
        AdicionaParametro(cmd, "@cod", x)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' The two dates go through AdicionaParametroData, so a blank date or "NULL" clears the column.
    ''' All other values are sent as strings.
    ''' </summary>
    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String) As Integer
        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand
        cmd.CommandText = "UPDATE TBS_Orgao_Emissor_Doc_Identidade SET Orgao_Emissor = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT  WHERE Cod = @cod"
        AdicionaParametro(cmd, "@descricao", descricao)
        AdicionaParametro(cmd, "@regAtivo", regAtivo)
        AdicionaParametroData(cmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(cmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(cmd, "@cod", x)
        Return Acesso_Dados.ExecuteNoneQuery(cmd)
    End Function
    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String) As Integer
        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' AtivacaoDT is taken from the application's clock and written into the text in yyyy/MM/dd
        ' HH:mm:ss form, not sent as a parameter.
        cmd.CommandText = "INSERT INTO TBS_Orgao_Emissor_Doc_Identidade (Orgao_Emissor, RegAtivo, AtivacaoDT) VALUES (@descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(cmd, "@descricao", descricao)
        AdicionaParametro(cmd, "@regativo", regativo)
        Return Acesso_Dados.ExecuteNoneQuery(cmd)
    End Function

    Private Shared Sub AdicionaParametro(ByVal cmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nome
        parametro.Value = If(valor, "")
        cmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' A blank value or "NULL" in any letter case becomes DBNull. Any other value is trimmed and
    ''' sent without surrounding single quotes, so 'v' is sent as v.
    ''' </summary>
    Private Shared Sub AdicionaParametroData(ByVal cmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nome
        Dim texto As String = If(valor, "").Trim()
        If texto = "" OrElse String.Equals(texto, "NULL", StringComparison.OrdinalIgnoreCase) Then
            parametro.Value = DBNull.Value
        Else
            parametro.Value = texto.Trim("'"c)
        End If
        cmd.Parameters.Add(parametro)
    End Sub

End Class
