' Reads and writes IdadeTP rows for a paged, searchable list, plus editing and inserting single
' records. strSQL supplies the base SELECT, which numbers rows by description. busca_tipo_idade
' and intBuscaTotalRegistros wrap that SELECT in the same description filter, so each page and the
' total count agree. Caller values reach SQL only as command parameters, built by
' AdicionaParametro, or by AdicionaParametroData for the two dates in updates. Acesso_Dados then
' runs each command.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class cl_tipo_idade

    ''' <summary>
    ''' Stops at the FROM clause with no WHERE, because callers append their own filter right after
    ''' it. SQL Server computes ROW_NUMBER after that WHERE, so Row numbers only the matching rows,
    ''' starting at 1.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT  " & _
           " ROW_NUMBER() OVER(ORDER BY IdadeTPDS ASC) AS Row," & _
           " IdadeTP," & _
           " IdadeTPDS, " & _
           " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO ,  " & _
           "AtivacaoDT," & _
           " InativacaoDT" & _
          " FROM IdadeTP (nolock) "
    End Function

    ''' <summary>
    ''' Nothing is sent as an empty string, not as NULL. A missing filter therefore becomes LIKE '%'
    ''' + '' + '%', which matches every non-null description.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal objcmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim objParametro As Common.DbParameter = objcmd.CreateParameter()
        objParametro.ParameterName = nome
        objParametro.Value = If(valor, String.Empty)
        objcmd.Parameters.Add(objParametro)
    End Sub

    ''' <summary>
    ''' Takes a date as a quoted SQL literal, as plain text, or as blank or NULL. A quoted value
    ''' loses its outer quotes, and doubled quotes collapse, so 'a''b' becomes a'b. Blank, or NULL
    ''' in any letter case, is sent as DBNull.
    ''' </summary>
    Private Shared Sub AdicionaParametroData(ByVal objcmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim objParametro As Common.DbParameter = objcmd.CreateParameter()
        objParametro.ParameterName = nome
        Dim texto As String = If(valor, String.Empty).Trim()
        If texto.Length >= 2 AndAlso texto.StartsWith("'") AndAlso texto.EndsWith("'") Then
            objParametro.Value = texto.Substring(1, texto.Length - 2).Replace("''", "'")
        ElseIf texto.Length = 0 OrElse String.Equals(texto, "NULL", StringComparison.OrdinalIgnoreCase) Then
            objParametro.Value = DBNull.Value
        Else
            objParametro.Value = texto
        End If
        objcmd.Parameters.Add(objParametro)
    End Sub

    Public Shared Function busca_tipo_idade(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Example: with a page size of 10 and nlinha 21, the inner query keeps Row 21 and up, and
        ' TOP returns Rows 21 to 30. An nlinha of 1 or less starts at the first matching row.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " & strSQL().ToString & " WHERE IdadeTPDS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha &
            " order by IdadeTPDS asc"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)

    End Function

    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Uses the same filter as busca_tipo_idade, so the count in column valor is the highest
        ' Row any page can return.
        objcmd.CommandText = "SELECT count(*) as valor " & " FROM ( " & strSQL().ToString & " WHERE IdadeTPDS LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  IdadeTP (nolock) WHERE IdadeTP = @x"
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "UPDATE IdadeTP SET IdadeTPDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT  WHERE IdadeTP = @x"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        AdicionaParametroData(objcmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(objcmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)
    End Function

    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' The key column is not listed, so its value comes from the table definition. AtivacaoDT
        ' is the application clock at insert time, written as a literal, and InativacaoDT is left
        ' out.
        objcmd.CommandText = "INSERT INTO IdadeTP (IdadeTPDS, RegAtivo, AtivacaoDT) " &
                             "VALUES (@descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regativo", regativo)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)

    End Function

End Class
