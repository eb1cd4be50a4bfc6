' Serves the tipo table for a paged search by description, a lookup by TipoID, an update and an
' insert. The search and the count wrap the SELECT from strSQL in the same filter, and both leave
' out tipoID 14. Paging stays consistent with the total because of this shared filter. Caller
' strings become parameters through AdicionaParametro, and the update dates go through
' AdicionaParametroData. Acesso_Dados runs each command.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class cl_tipo_ocorrencia

    ''' <summary>
    ''' Ends with the FROM clause; the listing and count methods append their WHERE immediately
    ''' after it. Row then counts only the rows that pass that WHERE.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT  " & _
           " ROW_NUMBER() OVER(ORDER BY tipoDS ASC) AS Row," & _
           " tipoID," & _
           " tipoDS, " & _
           " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO ," & _
           " AtivacaoDT," & _
           " InativacaoDT" & _
          " FROM tipo (nolock) "
    End Function

    ''' <summary>
    ''' Nothing turns into an empty string, so an empty search finds every row with a non-null
    ''' description.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal objcmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim objParametro As Common.DbParameter = objcmd.CreateParameter()
        objParametro.ParameterName = nome
        objParametro.Value = If(valor, String.Empty)
        objcmd.Parameters.Add(objParametro)
    End Sub

    ''' <summary>
    ''' Strips one pair of surrounding single quotes and undoes doubled quotes, so 'a''b' becomes
    ''' a'b. Empty input, or NULL in any case, maps to DBNull; other text passes through trimmed.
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

    Public Shared Function busca_tipo_ocorrencia(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' tipoID 14 is left out here and in intBuscaTotalRegistros, but not in selecionaRegistro
        ' or atualizaregistro. Example: with a page size of 10 and nlinha 11, Rows 11 to 20 of the
        ' remaining rows are returned.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " & strSQL().ToString & " WHERE tipoDS LIKE '%' + @filtro + '%' and tipoID<>14) AS tb WHERE tb.row >= " & nlinha &
            " order by tipoDS asc"
        AdicionaParametro(objcmd, "@filtro", filtro)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Must keep the same conditions as busca_tipo_occorencia, including tipoID<>14; otherwise
        ' the total would not match the pages.
        objcmd.CommandText = "SELECT count(*) as valor " & " FROM ( " & strSQL().ToString & " WHERE tipoDS LIKE '%' + @filtro + '%' and tipoID<>14) AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function
    ''' <summary>
    ''' Reads any TipoID, including 14, with all columns.
    ''' </summary>
    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  Tipo (nolock) WHERE TipoID = @x"
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Blank date fields become NULL through AdicionaParametroData; the description and status
        ' are sent as given, with Nothing turned into an empty string.
        objcmd.CommandText = "UPDATE Tipo SET TipoDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT  WHERE TipoID = @x"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        AdicionaParametroData(objcmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(objcmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)
    End Function

    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' TipoID is not supplied, so the table assigns it. AtivacaoDT is the application's current
        ' time, formatted yyyy/MM/dd HH:mm:ss.
        objcmd.CommandText = "INSERT INTO Tipo (TipoDS, RegAtivo, AtivacaoDT) " &
                             "VALUES (@descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regativo", regativo)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)

    End Function

End Class
