' Maintains ProfissionalTP rows for a paged, filtered list, a lookup by key, an update and an
' insert. busca_tipo_profissional and intBuscaTotalRegistros wrap the SELECT from strSQL in the
' same description filter, so the Row numbers line up with the total. Input strings are bound as
' parameters. The update's two dates are normalised by AdicionaParametroData. Unlike the classes
' whose key comes from the table, the insert here writes the key column from the caller's value.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class cl_tipo_profissional

    ''' <summary>
    ''' Selects RegSistema along with the usual columns. SITUACAO is ATIVO only when RegAtivo equals
    ''' 1.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT  " & _
           " ROW_NUMBER() OVER(ORDER BY ProfissionalDS ASC) AS Row," & _
           " ProfissionalTP," & _
           " ProfissionalDS, " & _
           " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO ," & _
           " RegSistema," & _
           " AtivacaoDT," & _
           " InativacaoDT" & _
          " FROM ProfissionalTP (nolock) "
    End Function

    ''' <summary>
    ''' Converts Nothing to an empty string before binding, so no parameter built here is ever NULL.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal objcmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim objParametro As Common.DbParameter = objcmd.CreateParameter()
        objParametro.ParameterName = nome
        objParametro.Value = If(valor, String.Empty)
        objcmd.Parameters.Add(objParametro)
    End Sub

    ''' <summary>
    ''' Accepts a date as it would appear in SQL text: a quoted value has its quotes removed and ''
    ''' reduced to '. Empty input, or NULL in any letter case, is sent as DBNull; anything else is
    ''' sent as trimmed text.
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

    Public Shared Function busca_tipo_profissional(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Example: with a page size of 25 and nlinha 26, the result is Rows 26 to 50 of the
        ' matching descriptions, ordered by ProfissionalDS.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " & strSQL().ToString & " WHERE ProfissionalDS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha &
            " order by ProfissionalDS asc"
        AdicionaParametro(objcmd, "@filtro", filtro)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Counts the rows matching the same LIKE as the listing, returned in column valor.
        objcmd.CommandText = "SELECT count(*) as valor " & " FROM ( " & strSQL().ToString & " WHERE ProfissionalDS LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  ProfissionalTP (nolock) WHERE ProfissionalTP = @x"
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' The key in @x is compared with ProfissionalTP. Blank dates clear their columns to NULL.
        objcmd.CommandText = "UPDATE ProfissionalTP SET ProfissionalDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT  WHERE ProfissionalTP = @x"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        AdicionaParametroData(objcmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(objcmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)
    End Function

    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String, ByVal tipo_profissional As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' The caller supplies ProfissionalTP, and it is written as given. AtivacaoDT is stamped
        ' from the application clock, and InativacaoDT is not set.
        objcmd.CommandText = "INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, RegAtivo, AtivacaoDT) " &
                             "VALUES (@tipo_profissional, @descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(objcmd, "@tipo_profissional", tipo_profissional)
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regativo", regativo)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)

    End Function


End Class
