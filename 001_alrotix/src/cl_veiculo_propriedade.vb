' Maintains TB_VEICULO_PROPRIEDADE through a paged description search, a read by PROPRIEDADECOD,
' an update, an insert, and an unfiltered read of all rows. busca_registro and
' intBuscaTotalRegistros both append the same PROPRIEDADEDS filter to the SELECT from strSQL.
' Caller input is bound as parameters by AdicionaParametro, while update dates are normalised by
' AdicionaParametroData. The results come from Acesso_Dados.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class cl_veiculo_propriedade

    ''' <summary>
    ''' Includes RegSistema. SITUACAO reads ATIVO only when RegAtivo is 1, and INATIVO for any other
    ''' value or NULL.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT  " & _
           " ROW_NUMBER() OVER(ORDER BY PROPRIEDADEDS ASC) AS Row," & _
           " PROPRIEDADECOD," & _
           " PROPRIEDADEDS, " & _
           " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO ," & _
           " RegSistema," & _
           " AtivacaoDT," & _
           " InativacaoDT" & _
          " FROM TB_VEICULO_PROPRIEDADE (nolock) "
    End Function

    ''' <summary>
    ''' Turns Nothing into an empty string, so the LIKE filter then matches every non-null
    ''' description.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal objcmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim objParametro As Common.DbParameter = objcmd.CreateParameter()
        objParametro.ParameterName = nome
        objParametro.Value = If(valor, String.Empty)
        objcmd.Parameters.Add(objParametro)
    End Sub

    ''' <summary>
    ''' Accepts a date as a quoted SQL literal and unwraps it, so 'a''b' becomes a'b. Blank input,
    ''' or the word NULL, is sent as DBNull; any other text is sent trimmed.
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

    Public Shared Function busca_registro(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Rows are kept from Row nlinha upward, numbered by description. TOP then takes the first
        ' page-size rows of those in the same description order.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " & strSQL().ToString & " WHERE PROPRIEDADEDS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha &
            " order by PROPRIEDADEDS asc"
        ' Example: with a page size of 10 and nlinha 21, Rows 21 to 30 are returned; nlinha 1
        ' gives the first page.
        AdicionaParametro(objcmd, "@filtro", filtro)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Shares the listing's filter, so the count in column valor is the last Row the pages can
        ' reach.
        objcmd.CommandText = "SELECT count(*) as valor " & " FROM ( " & strSQL().ToString & " WHERE PROPRIEDADEDS LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  TB_VEICULO_PROPRIEDADE (nolock) WHERE PROPRIEDADECOD = @x"
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Blank date fields become NULL; the description and status are bound as strings.
        objcmd.CommandText = "UPDATE TB_VEICULO_PROPRIEDADE SET PROPRIEDADEDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT  WHERE PROPRIEDADECOD = @x"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        AdicionaParametroData(objcmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(objcmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)
    End Function

    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' PROPRIEDADECOD is not written, so its value comes from the table. AtivacaoDT is the
        ' application clock as yyyy/MM/dd HH:mm:ss text.
        objcmd.CommandText = "INSERT INTO TB_VEICULO_PROPRIEDADE (PROPRIEDADEDS, RegAtivo, AtivacaoDT) " &
                             "VALUES (@descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regativo", regativo)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)

    End Function

    ''' <summary>
    ''' Returns all rows and columns, including inactive ones, unfiltered and with no ORDER BY.
    ''' </summary>
    Public Shared Function seleciona() As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  TB_VEICULO_PROPRIEDADE (nolock) "

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function


End Class
