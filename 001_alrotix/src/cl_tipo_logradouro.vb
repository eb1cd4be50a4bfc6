' Maintains TBS_TP_Logradouro through a searchable, paged list, a read by Cod, an update and an
' insert. The list and the count share strSQL, with the same WHERE on Logradouro, so the row
' numbers used for paging and the total match. All caller input is bound as parameters, with dates
' normalised by AdicionaParametroData. In this class the update and insert also carry Abreviatura,
' which the listing does not select. The insert computes Cod in SQL rather than taking it from the
' caller.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class cl_tipo_logradouro

    ''' <summary>
    ''' Rows are numbered by Logradouro after the caller's WHERE is applied. Abreviatura is absent
    ''' here, so the list cannot show it; selecionaRegistro returns it, because it uses SELECT *.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT  " & _
           " ROW_NUMBER() OVER(ORDER BY Logradouro ASC) AS Row," & _
           " Cod," & _
           " Logradouro, " & _
           " CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO ,  " & _
           "AtivacaoDT," & _
           " InativacaoDT" & _
          " FROM TBS_TP_Logradouro (nolock) "
    End Function

    ''' <summary>
    ''' Converts Nothing to an empty string, so optional text such as abreviatura is stored as an
    ''' empty string, never as NULL.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal objcmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim objParametro As Common.DbParameter = objcmd.CreateParameter()
        objParametro.ParameterName = nome
        objParametro.Value = If(valor, String.Empty)
        objcmd.Parameters.Add(objParametro)
    End Sub

    ''' <summary>
    ''' A single-quoted literal is unwrapped, so 'x' becomes x and '' inside becomes '. Blank input,
    ''' or the word NULL, becomes DBNull; other text is sent unchanged after trimming.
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

    Public Shared Function busca_tipo_logradouro(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Example: with a page size of 15 and nlinha 16, the second page holds Rows 16 to 30.
        ' Because the filter sits inside the numbered query, Row 16 is the sixteenth matching row,
        ' not the sixteenth row of the table.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR") & " tb.* FROM ( " & strSQL().ToString & " WHERE Logradouro LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha &
            " order by Logradouro asc"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function intBuscaTotalRegistros(ByVal filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Returns the number of matching rows in column valor, which is the last Row the paging
        ' query can reach.
        objcmd.CommandText = "SELECT count(*) as valor " & " FROM ( " & strSQL().ToString & " WHERE Logradouro LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)
        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function selecionaRegistro(ByVal x As String) As DataTable
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  " & " FROM  TBS_TP_Logradouro (nolock) WHERE Cod = @x"
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteReader(objcmd)
    End Function

    Public Shared Function atualizaregistro(ByVal x As String, ByVal descricao As String, ByVal regAtivo As String, ByVal ativacaoDT As String, ByVal inativacaoDT As String, ByVal abreviatura As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand
        ' Abreviatura goes through plain AdicionaParametro, so leaving it out stores an empty
        ' string. The two dates are cleared to NULL when blank.
        objcmd.CommandText = "UPDATE TBS_TP_Logradouro SET Logradouro = @descricao,RegAtivo=@regAtivo, " & _
                             "AtivacaoDT=@ativacaoDT,InativacaoDT = @inativacaoDT, Abreviatura = @abreviatura " & _
                             " WHERE Cod = @x"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regAtivo", regAtivo)
        AdicionaParametroData(objcmd, "@ativacaoDT", ativacaoDT)
        AdicionaParametroData(objcmd, "@inativacaoDT", inativacaoDT)
        AdicionaParametro(objcmd, "@abreviatura", abreviatura)
        AdicionaParametro(objcmd, "@x", x)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)
    End Function

    ''' <summary>
    ''' Example: with Cod values 3 and 7 in the table, the new row gets Cod 8. Unlike the other
    ''' columns, Cod is not a parameter.
    ''' </summary>
    Public Shared Function insereregistro(ByVal descricao As String, ByVal regativo As String, ByVal abreviatura As String) As Integer
        Dim objcmd As Common.DbCommand = Acesso_Dados.CreateCommand

        ' Cod is Max(Cod) + 1, or 0 on an empty table, read under a lock by the insert itself.
        objcmd.CommandText = "INSERT INTO TBS_TP_Logradouro (Logradouro, RegAtivo, AtivacaoDT, Abreviatura, Cod) " & _
                             "SELECT @descricao, @regativo, '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', @abreviatura, ISNULL(Max(Cod) + 1, 0) FROM TBS_TP_Logradouro WITH (UPDLOCK, HOLDLOCK)"
        AdicionaParametro(objcmd, "@descricao", descricao)
        AdicionaParametro(objcmd, "@regativo", regativo)
        AdicionaParametro(objcmd, "@abreviatura", abreviatura)

        Return Acesso_Dados.ExecuteNoneQuery(objcmd)

    End Function

End Class
