''' <summary>
''' Reads and writes the Veiculos table. strSQL gives a projection numbered and sorted by VeiculoDS,
''' which the paged search and the count both wrap as a subquery. Placa joins the letter and number
''' parts with a space. SITUACAO turns RegAtivo 1 into ATIVO and any other value into INATIVO.
''' Lookup, update and insert each build one command through Acesso_Dados and bind every value as
''' text through AdicionaParametro.
''' </summary>
Public Class cl_veiculo

    ''' <summary>
    ''' Row follows VeiculoDS ascending, and the outer paging query filters on it. With SQL Server's
    ''' default null handling, Placa is NULL when either plate part is NULL. The text ends after the
    ''' table hint so callers can append a WHERE clause.
    ''' </summary>
    Public Shared Function strSQL()
        Return " SELECT " &
            "  ROW_NUMBER() OVER(ORDER BY VeiculoDS ASC) AS Row, " &
            "VeiculoID, " &
            "VeiculoTP, " &
            "VeiculoDS, " &
            "(PlacaLetra + ' ' + PlacaNumero) as Placa, " &
            "  CASE RegAtivo WHEN 1 THEN 'ATIVO' ELSE 'INATIVO' END AS SITUACAO" &
            " FROM Veiculos (nolock) "
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, so a missing field is written as '' rather than NULL.
    ''' </summary>
    Private Shared Sub AdicionaParametro(objcmd As System.Data.Common.DbCommand, nome As String, valor As String)
        Dim objparam As System.Data.Common.DbParameter = objcmd.CreateParameter()
        objparam.ParameterName = nome
        objparam.Value = If(valor, "")
        objcmd.Parameters.Add(objparam)
    End Sub

    Public Shared Function busca_tipo_ligacao(filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As System.Data.Common.DbCommand
        Dim objds As DataTable

        objcmd = Acesso_Dados.CreateCommand
        ' Example: with a page size VALOR of 10 and nlinha 1, this returns the first 10 vehicles
        ' whose VeiculoDS contains the filter, in VeiculoDS order. An empty filter matches every
        ' vehicle whose VeiculoDS is not NULL.
        objcmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina.Rows(0).Item("VALOR") & " tb.* FROM ( " & strSQL.ToString & " WHERE VeiculoDS LIKE '%' + @filtro + '%') AS tb WHERE tb.row >= " & nlinha & " order by VeiculoDS asc"
        AdicionaParametro(objcmd, "@filtro", filtro)
        objds = Acesso_Dados.ExecuteReader(objcmd)
        Return objds

    End Function

    ''' <summary>
    ''' Returns one row whose column valor holds the match count for the same filter as the paged
    ''' search. nlinha is not read, so the count covers all pages.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(filtro As String, ByVal nlinha As Integer) As DataTable
        Dim objcmd As System.Data.Common.DbCommand
        Dim objds As DataTable
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT count(*) as valor  FROM ( " & strSQL.ToString & " WHERE VeiculoDS LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(objcmd, "@filtro", filtro)

        objds = Acesso_Dados.ExecuteReader(objcmd)
        Return objds
    End Function

    ''' <summary>
    ''' Returns all columns of the vehicle with that VeiculoID, or an empty table when none matches.
    ''' </summary>
    Public Shared Function selecionaRegistro(x As String) As DataTable
        Dim objcmd As System.Data.Common.DbCommand
        Dim objds As DataTable
        objcmd = Acesso_Dados.CreateCommand
        objcmd.CommandText = "SELECT *  FROM  Veiculos (nolock) WHERE VeiculoID =@VeiculoID"
        AdicionaParametro(objcmd, "@VeiculoID", x)

        objds = Acesso_Dados.ExecuteReader(objcmd)
        Return objds
    End Function

    ''' <summary>
    ''' Parameter names differ from column names: baseID goes to distritocod, propriedadeTP to
    ''' VeiculoEmpresa and st to Status. Keep that mapping when adding fields. Every listed column
    ''' is rewritten, so a field passed as Nothing is stored as ''.
    ''' </summary>
    Public Shared Function atualizaregistro(veiculoID As String, VeiculoTP As String, VeiculoDS As String, propriedadeTP As String, baseID As String, placaLetra As String, placaNumero As String, st As String, regAtivo As String) As Integer
        Dim objcmd As System.Data.Common.DbCommand
        Dim intid As Integer

        objcmd = Acesso_Dados.CreateCommand

        objcmd.CommandText = "Update Veiculos Set VeiculoTP= @VeiculoTP, distritocod=@distritocod , VeiculoDS=@VeiculoDS, Status=@Status, VeiculoEmpresa=@VeiculoEmpresa, PlacaLetra=@PlacaLetra, PlacaNumero=@PlacaNumero, RegAtivo=@RegAtivo where VeiculoID=@VeiculoID"
        AdicionaParametro(objcmd, "@VeiculoTP", VeiculoTP)
        AdicionaParametro(objcmd, "@distritocod", baseID)
        AdicionaParametro(objcmd, "@VeiculoDS", VeiculoDS)
        AdicionaParametro(objcmd, "@Status", st)
        AdicionaParametro(objcmd, "@VeiculoEmpresa", propriedadeTP)
        AdicionaParametro(objcmd, "@PlacaLetra", placaLetra)
        AdicionaParametro(objcmd, "@PlacaNumero", placaNumero)
        AdicionaParametro(objcmd, "@RegAtivo", regAtivo)
        AdicionaParametro(objcmd, "@VeiculoID", veiculoID)

        intid = Acesso_Dados.ExecuteNoneQuery(objcmd)
        Return intid

    End Function

    ''' <summary>
    ''' Uses the same argument-to-column mapping as atualizaregistro. VeiculoID is not supplied, so
    ''' the database must assign it.
    ''' </summary>
    Public Shared Function insereregistro(VeiculoTP As String, VeiculoDS As String, propriedadeTP As String, baseID As String, placaLetra As String, placaNumero As String, st As String, regAtivo As String) As Integer
        Dim objcmd As System.Data.Common.DbCommand
        Dim intid As Integer
        objcmd = Acesso_Dados.CreateCommand

        objcmd.CommandText = "Insert into Veiculos(VeiculoTP,distritocod, VeiculoDS, PlacaLetra, PlacaNumero, Status, VeiculoEmpresa, RegAtivo) values(@VeiculoTP,@distritocod ,@VeiculoDS,@PlacaLetra,@PlacaNumero,@Status,@VeiculoEmpresa,@RegAtivo)"
        AdicionaParametro(objcmd, "@VeiculoTP", VeiculoTP)
        AdicionaParametro(objcmd, "@distritocod", baseID)
        AdicionaParametro(objcmd, "@VeiculoDS", VeiculoDS)
        AdicionaParametro(objcmd, "@PlacaLetra", placaLetra)
        AdicionaParametro(objcmd, "@PlacaNumero", placaNumero)
        AdicionaParametro(objcmd, "@Status", st)
        AdicionaParametro(objcmd, "@VeiculoEmpresa", propriedadeTP)
        AdicionaParametro(objcmd, "@RegAtivo", regAtivo)

        ' The value returned is whatever Acesso_Dados.ExecuteNoneQuery reports for the insert.
        intid = Acesso_Dados.ExecuteNoneQuery(objcmd)
        Return intid
    End Function


End Class
