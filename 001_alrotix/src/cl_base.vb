Imports System.Data.SqlClient
''' <summary>
''' Same pattern as cl_bairro, but against TB_DISTRITO with no municipality join: paged listing,
''' count, single read, update, insert and a full list.
''' </summary>
Public Class cl_base
    Private Shared Sub adiciona_parametro(ByVal cmd As Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim p As Data.Common.DbParameter = cmd.CreateParameter
        p.ParameterName = nome
        p.Value = If(valor, "")
        cmd.Parameters.Add(p)
    End Sub

    Private Shared Sub adiciona_parametro_data(ByVal cmd As Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim p As Data.Common.DbParameter = cmd.CreateParameter
        p.ParameterName = nome
        Dim texto As String = If(valor, "").Trim()
        ' Quotes are stripped before the empty/NULL test, as in cl_bairro: "'NULL'" becomes DBNull
        ' and "'x'" becomes x.
        If texto.Length >= 2 AndAlso texto.StartsWith("'") AndAlso texto.EndsWith("'") Then
            texto = texto.Substring(1, texto.Length - 2).Replace("''", "'")
        End If
        If texto = "" OrElse String.Equals(texto, "NULL", StringComparison.OrdinalIgnoreCase) Then
            p.Value = DBNull.Value
        Else
            p.Value = texto
        End If
        cmd.Parameters.Add(p)
    End Sub

    Public Shared Function strSQL()

        ' Includes RegSistema and joins no municipality. Callers append the WHERE, and row numbers
        ' follow DistritoDS within the filtered set.
        Return " SELECT   ROW_NUMBER() OVER(ORDER BY DistritoDS ASC) AS Row, " & _
               "DistritoCOD, DistritoDS, " & _
               " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO , RegSistema, AtivacaoDT, InativacaoDT FROM TB_DISTRITO (nolock) "
    End Function
    Public Shared Function busca_tipo_ligacao(ByVal filtro As String, ByVal nlinha As Integer) As DataTable

        Dim cmd As Data.Common.DbCommand

        cmd = Acesso_Dados.CreateCommand
        ' Pages TB_DISTRITO rows: a page size of 20 with nlinha 41 gives rows 41 to 60 among those
        ' matching the filter.
        cmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina.Rows(0)("VALOR") & " tb.* FROM ( " & _
                            strSQL.ToString & " WHERE DistritoDS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha & " order by DistritoDS asc"
        adiciona_parametro(cmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable

        Dim cmd As Data.Common.DbCommand

        cmd = Acesso_Dados.CreateCommand
        ' Uses the same subquery and filter as busca_tipo_ligacao, so the count matches the rows
        ' that paging walks through.
        cmd.CommandText = "SELECT count(*) as valor  FROM ( " & _
                            strSQL.ToString & " WHERE DistritoDS LIKE '%' + @filtro + '%') AS tb"
        adiciona_parametro(cmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable

        Dim cmd As Data.Common.DbCommand

        cmd = Acesso_Dados.CreateCommand

        ' Returns all TB_DISTRITO columns for one DistritoCOD, including Cod_Municipio, which the
        ' paged list does not show.
        cmd.CommandText = "SELECT *  FROM  TB_DISTRITO (nolock) WHERE DistritoCOD =@x"
        adiciona_parametro(cmd, "@x", x)
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String, ByVal codigomunicipio As String) As Integer

        Dim cmd As Data.Common.DbCommand

        cmd = Acesso_Dados.CreateCommand
        ' Also sets the district's municipality code; blank dates become NULL through
        ' adiciona_parametro_data.
        cmd.CommandText = "UPDATE TB_DISTRITO SET DistritoDS = @descricao,RegAtivo=@regAtivo, AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT, Cod_Municipio =@codigomunicipio  WHERE DistritoCOD =@x"
        adiciona_parametro(cmd, "@descricao", descricao)
        adiciona_parametro(cmd, "@regAtivo", regAtivo)
        adiciona_parametro_data(cmd, "@ativacaoDT", ativacaoDT)
        adiciona_parametro_data(cmd, "@inativacaoDT", inativacaoDT)
        adiciona_parametro(cmd, "@codigomunicipio", codigomunicipio)
        adiciona_parametro(cmd, "@x", x)
        Return Acesso_Dados.ExecuteNoneQuery(cmd)

    End Function

    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String, ByVal codigomunicipio As String) As Integer

        Dim cmd As Data.Common.DbCommand

        cmd = Acesso_Dados.CreateCommand

        ' The activation time is the application clock in yyyy/MM/dd HH:mm:ss, put into the text
        ' as a literal.
        cmd.CommandText = "INSERT INTO TB_DISTRITO (DistritoDS,  RegAtivo, AtivacaoDT, Cod_Municipio) VALUES (@descricao, @regativo, '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', @codigomunicipio)"
        adiciona_parametro(cmd, "@descricao", descricao)
        adiciona_parametro(cmd, "@regativo", regativo)
        adiciona_parametro(cmd, "@codigomunicipio", codigomunicipio)
        Return Acesso_Dados.ExecuteNoneQuery(cmd)

    End Function

    Public Shared Function seleciona() As DataTable

        Dim cmd As Data.Common.DbCommand

        cmd = Acesso_Dados.CreateCommand

        ' Returns every district, active or not, in no declared order.
        cmd.CommandText = "SELECT *  FROM  TB_DISTRITO (nolock)"
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function
End Class
