''' <summary>
''' Reads and writes rows of TB_APOIO_SOLICITADO. strSQL supplies a numbered, sorted projection that
''' both the paged search and the count wrap as a subquery, so they share the same filter and
''' ordering. Page size is read from the first row of cl_geral.intNumeroRegistroPagina, and the page
''' starts at the Row number the caller passes. Lookup, update and insert each build one command
''' through Acesso_Dados. Values are bound through the two private helpers, which turn Nothing into
''' an empty string or, for dates, into a database NULL.
''' </summary>
Public Class cl_apoio

    ''' <summary>
    ''' Row is numbered by APOIODS ascending over the whole filtered set, which is what the outer
    ''' paging query filters on. The text ends right after the table hint so callers can append
    ''' their own WHERE clause. No return type is declared, so callers call ToString on the result.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT " &
            "  ROW_NUMBER() OVER(ORDER BY APOIODS ASC) AS Row, " &
            "APOIOCD, " &
            "APOIODS, " &
            " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO , " &
            "RegSistema, " &
            "AtivacaoDT, " &
            "InativacaoDT" &
            " FROM TB_APOIO_SOLICITADO (nolock) "
    End Function

    ''' <summary>
    ''' Binds a value without a declared type. Nothing becomes an empty string, so a missing value
    ''' is stored as '' rather than NULL.
    ''' </summary>
    Private Shared Sub AdicionaParametro(objcmd As System.Data.Common.DbCommand, nome As String, valor As String)
        Dim objparam As System.Data.Common.DbParameter = objcmd.CreateParameter()
        objparam.ParameterName = nome
        objparam.Value = If(valor, "")
        objcmd.Parameters.Add(objparam)
    End Sub

    Private Shared Sub AdicionaParametroData(objcmd As System.Data.Common.DbCommand, nome As String, valor As String)
        Dim objparam As System.Data.Common.DbParameter = objcmd.CreateParameter()
        objparam.ParameterName = nome
        Dim texto As String = If(valor, "").Trim()
        ' Strips one pair of enclosing single quotes, so a value already quoted for literal SQL is
        ' bound without them. For example, 'NULL' with quotes becomes NULL and is then handled by
        ' the next check.
        If texto.Length >= 2 AndAlso texto.StartsWith("'") AndAlso texto.EndsWith("'") Then
            texto = texto.Substring(1, texto.Length - 2)
        End If
        ' Empty text or the word NULL, in any letter case, binds DBNull so the column is cleared.
        ' Any other text is sent as is for the database to convert to a date.
        If texto = "" OrElse String.Equals(texto, "NULL", StringComparison.OrdinalIgnoreCase) Then
            objparam.Value = DBNull.Value
        Else
            objparam.Value = texto
        End If
        objcmd.Parameters.Add(objparam)
    End Sub

    Public Shared Function busca_registro(filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As System.Data.Common.DbCommand
        Dim objds As DataTable

        objcmd = Acesso_Dados.CreateCommand
        ' Example: with VALOR 20 and nlinha 41, the subquery numbers every match and the outer
        ' query keeps up to 20 rows with Row 41 or above, which gives matches 41 to 60. An empty
        ' filter becomes LIKE '%%', which matches every row whose APOIODS is not NULL.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina.Rows(0).Item("VALOR") & " tb.* FROM ( " & strSQL.ToString & " WHERE APOIODS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha & " order by APOIODS asc"
        AdicionaParametro(objcmd, "@filtro", filtro)
        objds = Acesso_Dados.ExecuteReader(objcmd)
        Return objds

    End Function

    ''' <summary>
    ''' Returns one row whose column valor holds the number of matches for the same filter
    ''' busca_registro uses. nlinha is not read, so the count covers every page.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As System.Data.Common.DbCommand
        Dim objds As DataTable
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT count(*) as valor  FROM ( " & strSQL.ToString & " WHERE APOIODS LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)

        objds = Acesso_Dados.ExecuteReader(objcmd)
        Return objds
    End Function

    ''' <summary>
    ''' Returns all columns of the row with that APOIOCD, or an empty table when none matches.
    ''' </summary>
    Public Shared Function selecionaRegistro(x As String) As DataTable
        Dim objcmd As System.Data.Common.DbCommand
        Dim objds As DataTable
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  FROM  TB_APOIO_SOLICITADO (nolock) WHERE APOIOCD =@APOIOCD"
        AdicionaParametro(objcmd, "@APOIOCD", x)

        objds = Acesso_Dados.ExecuteReader(objcmd)
        Return objds
    End Function
    ''' <summary>
    ''' Overwrites the description, the active flag and both dates of one APOIOCD. The dates go
    ''' through AdicionaParametroData, so empty or NULL input clears them. The method returns
    ''' whatever Acesso_Dados.ExecuteNoneQuery gives back.
    ''' </summary>
    Public Shared Function atualizaregistro(x As String, descricao As String, regAtivo As String, ativacaoDT As String, inativacaoDT As String) As Integer
        Dim objcmd As System.Data.Common.DbCommand
        Dim intid As Integer
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "UPDATE TB_APOIO_SOLICITADO SET APOIODS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT  WHERE APOIOCD =@APOIOCD"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametroData(objcmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(objcmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        AdicionaParametro(objcmd, "@APOIOCD", x)
        intid = Acesso_Dados.ExecuteNoneQuery(objcmd)
        Return intid
    End Function

    Public Shared Function insereregistro(descricao As String, regativo As String) As Integer
        Dim objcmd As System.Data.Common.DbCommand
        Dim intid As Integer
        objcmd = Acesso_Dados.CreateCommand
        ' AtivacaoDT comes from the application machine's clock and is written into the SQL text,
        ' not taken from the database server. InativacaoDT is not supplied.
        objcmd.CommandText = "INSERT INTO TB_APOIO_SOLICITADO (APOIODS, RegAtivo, AtivacaoDT) VALUES (@descricao, @regAtivo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regAtivo", regativo)
        intid = Acesso_Dados.ExecuteNoneQuery(objcmd)
        Return intid
    End Function

End Class
