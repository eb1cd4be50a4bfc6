' Manages UnidadesDestino through a paged search, a read by UnidadeCOD, an update, an insert, and
' a counter kept in ParametrosGerais. The search and its count share strSQL and the same UnidadeDS
' filter, so the Row numbers fit the total. The update and the insert also write CNES, which the
' listing does not select. Seleciona_Codigo_Unidade advances the counter and returns its new value
' in one database statement; insereregistro itself takes strUnidadeCOD as given.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class cl_unidade_destino

    ''' <summary>
    ''' Numbers rows by UnidadeDS after the caller's WHERE is applied. CNES is not among the
    ''' columns, though selecionaRegistro returns it through SELECT *.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT  " & _
           " ROW_NUMBER() OVER(ORDER BY UnidadeDS ASC) AS Row," & _
           " UnidadeCOD," & _
           " UnidadeDS, " & _
           " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO ," & _
           " AtivacaoDT," & _
           " InativacaoDT" & _
          " FROM UnidadesDestino (nolock) "
    End Function

    ''' <summary>
    ''' Nothing is bound as an empty string. An absent CNES therefore stores an empty string, and an
    ''' absent filter lists every non-null description.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal objcmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim objParametro As Common.DbParameter = objcmd.CreateParameter()
        objParametro.ParameterName = nome
        objParametro.Value = If(valor, String.Empty)
        objcmd.Parameters.Add(objParametro)
    End Sub

    ''' <summary>
    ''' Strips a surrounding pair of single quotes and turns '' into '. Blank input, or NULL in any
    ''' case, becomes DBNull; other text goes through trimmed.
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

    Public Shared Function busca_unidade_destino(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Example: with a page size of 10 and nlinha 1, Rows 1 to 10 come back; nlinha 11 gives
        ' Rows 11 to 20.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " & strSQL().ToString & " WHERE UnidadeDS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha &
            " order by UnidadeDS asc"
        AdicionaParametro(objcmd, "@filtro", filtro)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Counts with the same UnidadeDS filter, returned in column valor.
        objcmd.CommandText = "SELECT count(*) as valor " & " FROM ( " & strSQL().ToString & " WHERE UnidadeDS LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  UnidadesDestino (nolock) WHERE UnidadeCOD = @x"
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String, ByVal strCNES As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Blank dates clear their columns to NULL, while CNES is bound as plain text.
        objcmd.CommandText = "UPDATE UnidadesDestino SET unidadeDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT, CNES = @cnes  WHERE UnidadeCOD = @x"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        AdicionaParametroData(objcmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(objcmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(objcmd, "@cnes", strCNES)
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)
    End Function

    Public Shared Function insereregistro(ByVal strUnidadeCOD As String, ByVal descricao As String, ByVal regativo As String, ByVal strCNES As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' The caller supplies UnidadeCOD, and it is written as given. AtivacaoDT is the
        ' application clock at insert time.
        objcmd.CommandText = "INSERT INTO UnidadesDestino (UnidadeCOD, UnidadeDS, RegAtivo, AtivacaoDT, CNES) " &
                             "VALUES (@unidadecod, @descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', @cnes)"
        AdicionaParametro(objcmd, "@unidadecod", strUnidadeCOD)
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regativo", regativo)
        AdicionaParametro(objcmd, "@cnes", strCNES)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)

    End Function

    ''' <summary>
    ''' Returns the value now stored in UNICD_ID. Example: a stored 88 becomes 89, OUTPUT yields 88,
    ''' and 88 + 1 returns 89. A stored 89 becomes 101, OUTPUT yields 89, and 89 + 1 = 90 is
    ''' replaced by 101, so the return again equals the stored value.
    ''' </summary>
    Public Shared Function Seleciona_Codigo_Unidade() As Integer
        Dim objCMD As Common.DbCommand = Acesso_Dados.CreateCommand
        ' The increment and the read happen in one UPDATE, and OUTPUT deleted gives the value from
        ' before the change. If ParametrosGerais has no rows, Rows(0) below fails.
        objCMD.CommandText = "UPDATE ParametrosGerais SET UNICD_ID = CASE WHEN UNICD_ID + 1 = 90 THEN 101 ELSE UNICD_ID + 1 END OUTPUT deleted.UNICD_ID"

        Dim dt As DataTable = Acesso_Dados.ExecuteReader(objCMD)

        'Pegar o código do ParametroGeral e já somar +1 à ele, deste modo estaremos pegando o próximo valor Disponivel
        Dim intCod_Unidade As Integer = dt.Rows(0)("UNICD_ID") + 1

        '----Pular o 90 que é de unidade da PM junto ao 101 que é para o inicio das Unidades------------
        '--- 90 = PM --- 101 = Inicio das Unidades ------------
        If intCod_Unidade = 90 Then
            intCod_Unidade = 101
        End If

        ' The code has already been copied into intCod_Unidade, so emptying the table loses
        ' nothing that is returned.
        dt.Clear()

        'O UPDATE('Atualização') no ParametrosGerais com o "Próximo valor disponivel" já foi feito na mesma instrução da leitura

        Return intCod_Unidade
    End Function

End Class
