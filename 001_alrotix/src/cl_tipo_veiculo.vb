' Handles VeiculosTP for a filtered, paged list, a read by VeiculoTP, an update, an insert, and an
' unfiltered read of the whole table. The paged list and its count share the SELECT from strSQL
' and the same description filter, so the pages and the total describe the same rows. Every caller
' value is bound as a parameter; dates in updates go through AdicionaParametroData. The insert
' takes the VeiculoTP key from the caller.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class cl_tipo_veiculo

    ''' <summary>
    ''' Reads from VeiculosTP and includes RegSistema. Row is numbered by VeiculoDS after the
    ''' caller's appended WHERE.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT  " & _
           " ROW_NUMBER() OVER(ORDER BY VeiculoDS ASC) AS Row," & _
           " VeiculoTP," & _
           " VeiculoDS, " & _
           " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO ," & _
           " RegSistema," & _
           " AtivacaoDT," & _
           " InativacaoDT" & _
          " FROM VeiculosTP (nolock) "
    End Function

    ''' <summary>
    ''' Binds Nothing as an empty string, so a missing filter matches every non-null description.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal objcmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim objParametro As Common.DbParameter = objcmd.CreateParameter()
        objParametro.ParameterName = nome
        objParametro.Value = If(valor, String.Empty)
        objcmd.Parameters.Add(objParametro)
    End Sub

    ''' <summary>
    ''' A value wrapped in single quotes is unwrapped, with doubled quotes collapsed. Empty input,
    ''' or NULL in any case, becomes DBNull, and other input is passed on trimmed.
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

    Public Shared Function busca_tipo_veiculo(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Example: with a page size of 10 and nlinha 31, the fourth page, Rows 31 to 40, is
        ' returned. The page size is read again from cl_geral on each call.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " & strSQL().ToString & " WHERE VeiculoDS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha &
            " order by VeiculoDS asc"
        AdicionaParametro(objcmd, "@filtro", filtro)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Applies the same VeiculoDS filter as the listing, so the count in valor equals the
        ' number of rows the pages can show.
        objcmd.CommandText = "SELECT count(*) as valor " & " FROM ( " & strSQL().ToString & " WHERE VeiculoDS LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  VeiculosTP (nolock) WHERE VeiculoTP = @x"
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Both date parameters may be blank to store NULL. VeiculoTP identifies the row and is
        ' itself not changed.
        objcmd.CommandText = "UPDATE VeiculosTP SET VeiculoDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT  WHERE VeiculoTP = @x"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        AdicionaParametroData(objcmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(objcmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)
    End Function

    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String, ByVal tipo_veiculo As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' VeiculoTP comes from tipo_veiculo as given. AtivacaoDT is the application's time at
        ' insert, and InativacaoDT stays unset.
        objcmd.CommandText = "INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, AtivacaoDT) " &
                             "VALUES (@tipo_veiculo, @descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(objcmd, "@tipo_veiculo", tipo_veiculo)
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regativo", regativo)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)

    End Function

    ''' <summary>
    ''' Returns every VeiculosTP row and column, active and inactive alike, with no ORDER BY, so the
    ''' row order is whatever the server returns.
    ''' </summary>
    Public Shared Function seleciona() As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  VeiculosTP (nolock) "

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function


End Class
