' Handles the LigacaoTP table for a filtered, paged listing, a single-record read, an update and
' an insert. Each listing query, and the matching count query, is built by appending a WHERE on
' LigacaoTPDS to the SELECT from strSQL. Row numbering and the count therefore cover the same
' rows. Every caller value goes into a parameter through AdicionaParametro, or through
' AdicionaParametroData when it is an activation or inactivation date. The results come back from
' Acesso_Dados as a DataTable or an integer.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class cl_tipo_ligacao

    ''' <summary>
    ''' Also exposes RegSistema, unlike the IdadeTP query. SITUACAO shows ATIVO only when RegAtivo
    ''' is 1; 0, any other value, or NULL shows INATIVO.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT  " & _
           " ROW_NUMBER() OVER(ORDER BY LigacaoTPDS ASC) AS Row," & _
           " LigacaoTPID," & _
           " LigacaoTPDS, " & _
           " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO ," & _
           " RegSistema," & _
           " AtivacaoDT," & _
           " InativacaoDT" & _
          " FROM LigacaoTP (nolock) "
    End Function

    ''' <summary>
    ''' A Nothing value becomes an empty string, so the database never sees NULL here. An empty
    ''' filter lists every row whose description is not null.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal objcmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim objParametro As Common.DbParameter = objcmd.CreateParameter()
        objParametro.ParameterName = nome
        objParametro.Value = If(valor, String.Empty)
        objcmd.Parameters.Add(objParametro)
    End Sub

    ''' <summary>
    ''' Unwraps a value passed as a quoted SQL literal: 'x' is sent as x, with '' turned back into
    ''' '. An empty value, or NULL in any case, is sent as DBNull; anything else is sent as the
    ''' trimmed text.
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

    Public Shared Function busca_tipo_ligacao(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' The page size is read from the first row of cl_geral.intNumeroRegistroPagina on every
        ' call. Example: with a size of 20 and nlinha 41, Rows 41 to 60 come back in description
        ' order.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " & strSQL().ToString & " WHERE LigacaoTPDS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha &
            " order by ligacaotpds asc"
        AdicionaParametro(objcmd, "@filtro", filtro)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Counts with the same LIKE condition as the listing, so a caller can divide this count by
        ' the page size to know how many pages exist.
        objcmd.CommandText = "SELECT count(*) as valor " & " FROM ( " & strSQL().ToString & " WHERE LigacaoTPDS LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  LigacaoTP (nolock) WHERE LigacaoTPID = @x"
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Both dates go through AdicionaParametroData, so a blank field clears the column to NULL
        ' rather than storing an empty string.
        objcmd.CommandText = "UPDATE LigacaoTP SET LigacaoTPDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT  WHERE LigacaoTPID = @x"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        AdicionaParametroData(objcmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(objcmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)
    End Function

    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' LigacaoTPID is not written, so the new key comes from the table. AtivacaoDT is stamped
        ' from the application clock as yyyy/MM/dd HH:mm:ss text.
        objcmd.CommandText = "INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, AtivacaoDT) " &
                             "VALUES (@descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regativo", regativo)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)

    End Function

End Class
