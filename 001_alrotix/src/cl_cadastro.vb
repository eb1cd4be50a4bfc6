''' <summary>
''' Wraps the SQL reads and writes for teams, vehicle items, professionals, vehicles, bases and
''' vehicle situations in shared functions, plus, in rs, two checks on occurrences. Most functions
''' build a DbCommand from Acesso_Dados.CreateCommand, bind values through AdicionaParametro and
''' hand the command to Acesso_Dados.ExecuteReader, which returns a DataTable, or to
''' ExecuteNoneQuery for writes. Four professional writes instead open their own SqlConnection
''' through Conexao.AbreConexao, type each parameter explicitly and close the connection in a
''' Finally block. The tables are linked through shared keys: EquipePadrao joins Equipes to
''' Profissionais, Veiculos.Status points into the situation tables, and Veiculos.distritocod and
''' TB_DISTRITO.DistritoCOD carry the base code.
''' </summary>
Public Class ro

    ''' <summary>
    ''' Shared by every Acesso_Dados-based query in both classes, which is why it is Friend rather
    ''' than Private. A Nothing value is sent as an empty string, so these commands never bind a
    ''' database NULL, and every value is bound as a String even when the column is numeric.
    ''' </summary>
    Friend Shared Sub AdicionaParametro(cmd As Common.DbCommand, nome As String, valor As String)
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nome
        parametro.Value = If(valor, String.Empty)
        cmd.Parameters.Add(parametro)
    End Sub

#Region "Cadastro de Equipes"
    ''' <summary>
    ''' Lists teams whose RegSistema is NULL, regardless of RegAtivo, so inactive teams are still
    ''' included; the Ativo variant below filters on RegAtivo = 1 instead.
    ''' </summary>
    Public Shared Function ro_Cadastro_Lista_Equipe() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From Equipes WHERE RegSistema IS NULL order by EquipeDS"
        ro_Cadastro_Lista_Equipe = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    Public Shared Function ro_Cadastro_Lista_Equipe_Ativo() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From Equipes WHERE RegAtivo = 1 order by EquipeDS"
        ro_Cadastro_Lista_Equipe_Ativo = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Takes the ID as a string and binds it as text, so the comparison with EquipeID relies on the
    ''' database converting the value; a missing ID yields an empty table.
    ''' </summary>
    Public Shared Function ro_Info_Equipe(equipeID As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From Equipes where EquipeID=@equipeID order by EquipeDS"
        AdicionaParametro(SQLStmt, "@equipeID", equipeID)
        ro_Info_Equipe = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Overwrites only the description and the active flag; the result is whatever
    ''' Acesso_Dados.ExecuteNoneQuery reports for the UPDATE.
    ''' </summary>
    Public Shared Function ro_Atualiza_Equipe(equipeID As String, equipeDS As String, regAtivo As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "Update Equipes Set EquipeDS= @equipeDS, RegAtivo=@regAtivo where EquipeID=@equipeID"
        AdicionaParametro(SQLStmt, "@equipeDS", equipeDS)
        AdicionaParametro(SQLStmt, "@regAtivo", regAtivo)
        AdicionaParametro(SQLStmt, "@equipeID", equipeID)
        ro_Atualiza_Equipe = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

    ''' <summary>
    ''' EquipeID is not supplied, so the database must generate it; the caller gets no new ID back
    ''' from this call.
    ''' </summary>
    Public Shared Function ro_Insere_Equipe(equipeDS As String, regAtivo As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "Insert into Equipes(EquipeDS,RegAtivo) values(@equipeDS,@regAtivo)"
        AdicionaParametro(SQLStmt, "@equipeDS", equipeDS)
        AdicionaParametro(SQLStmt, "@regAtivo", regAtivo)
        ro_Insere_Equipe = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

#End Region

#Region "Cadastro de Item"
    Public Shared Function ro_Cadastro_Lista_Item() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From Tb_Item_Veiculo order by ITEMVEICULODS"
        ro_Cadastro_Lista_Item = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Same lookup pattern as ro_Info_Equipe, but keyed on ITEMVEICULOCOD.
    ''' </summary>
    Public Shared Function ro_Info_Item(ItemID As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From Tb_Item_Veiculo where ITEMVEICULOCOD=@itemID order by ITEMVEICULODS"
        AdicionaParametro(SQLStmt, "@itemID", ItemID)
        ro_Info_Item = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' REGISTRODTHR is stamped with getdate(), so the time comes from the database server clock,
    ''' not from the application machine as in ro_Insere_Base.
    ''' </summary>
    Public Shared Function ro_Atualiza_Item(itemID As String, itemDS As String, regAtivo As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "Update Tb_Item_Veiculo Set ITEMVEICULODS= @itemDS, REGISTROST=@regAtivo, REGISTRODTHR=getdate() where ITEMVEICULOCOD=@itemID"
        AdicionaParametro(SQLStmt, "@itemDS", itemDS)
        AdicionaParametro(SQLStmt, "@regAtivo", regAtivo)
        AdicionaParametro(SQLStmt, "@itemID", itemID)
        ro_Atualiza_Item = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

    ''' <summary>
    ''' REGISTROST receives the regAtivo argument, and the timestamp is again taken from the
    ''' database server clock.
    ''' </summary>
    Public Shared Function ro_Insere_Item(itemDS As String, regAtivo As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "Insert into Tb_Item_Veiculo(ITEMVEICULODS,REGISTROST,REGISTRODTHR) values(@itemDS,@regAtivo, getdate())"
        AdicionaParametro(SQLStmt, "@itemDS", itemDS)
        AdicionaParametro(SQLStmt, "@regAtivo", regAtivo)
        ro_Insere_Item = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

#End Region

#Region "Cadastro de Profissionais"

    Public Shared Function ro_Cadastro_Lista_Profissional() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From Profissionais order by ProfissionalNM"
        ro_Cadastro_Lista_Profissional = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function


    ''' <summary>
    ''' Returns the shared inner SELECT used for paging; it deliberately ends right after the FROM,
    ''' so callers append their own WHERE clause. Because that WHERE sits in the same SELECT as
    ''' ROW_NUMBER, rows are numbered only among the names that pass the filter, ordered by
    ''' ProfissionalNM and starting at 1. Status 'D' shows as DISPONÍVEL and any other value,
    ''' including NULL, shows as INDISPONÍVEL.
    ''' </summary>
    Public Shared Function StrSQLProfissional() As Object

        StrSQLProfissional = " SELECT " &
        "  ROW_NUMBER() OVER(ORDER BY " &
        "ProfissionalNM) AS Row, ProfissionalID, ProfissionalNM, ProfissionalTP, " &
        " CASE Status WHEN 'D' THEN 'DISPONÍVEL' ELSE 'INDISPONÍVEL' END AS SITUACAO" &
        " FROM Profissionais (nolock) "
    End Function

    ''' <summary>
    ''' Counts the professionals whose name contains filtro anywhere, with the same filter as
    ''' SelecionaProfissionais, so the count matches the pages it returns. The result is a one-row
    ''' table holding the total in column valor. An empty filter gives LIKE '%%', which matches
    ''' every non-NULL name.
    ''' </summary>
    Public Shared Function IntBuscaTotalRegistrosProfissionais(filtro As String, linhas As Integer) As DataTable


        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT count(*) as valor " &
                                " FROM ( " & StrSQLProfissional().ToString & " WHERE ProfissionalNM LIKE '%' + @filtro + '%') AS tb"
        AdicionaParametro(SQLStmt, "@filtro", filtro)

        IntBuscaTotalRegistrosProfissionais = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Returns one page of professionals: a row-number floor plus TOP with the page size. For
    ''' example, with a page size of 10 and linhas = 21, rows 21 to 30 come back, and linhas = 1
    ''' gives the first page.
    ''' </summary>
    Public Shared Function SelecionaProfissionais(filtro As String, linhas As Integer) As DataTable
        Dim sqlStmt As Common.DbCommand = Acesso_Dados.CreateCommand()

        ' The page size comes from column VALOR in the first row of
        ' cl_geral.intNumeroRegistroPagina(), and it and linhas are written straight into the SQL
        ' text; only the name filter is bound as a parameter.
        sqlStmt.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina().Rows(0).Item("VALOR") & " tb.* FROM ( " &
                                StrSQLProfissional().ToString &
                                " WHERE ProfissionalNM LIKE '%' + @filtro + '%') AS tb" &
                                " WHERE tb.row >= " & linhas & " order by ProfissionalNM"
        AdicionaParametro(sqlStmt, "@filtro", filtro)

        SelecionaProfissionais = Acesso_Dados.ExecuteReader(sqlStmt)
    End Function

    ''' <summary>
    ''' Reads the whole Profissionais row for the given ID with NOLOCK; an unknown ID yields an
    ''' empty table.
    ''' </summary>
    Public Shared Function SelecionaRegistroProfissional(x As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT *  FROM  Profissionais (nolock) WHERE ProfissionalID =@profissionalID"
        AdicionaParametro(SQLStmt, "@profissionalID", x)

        SelecionaRegistroProfissional = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Updates every editable professional column in one statement. It binds the ID as VarChar,
    ''' whereas ro_Atualiza_Profissional converts it to Int. Unlike that function, it leaves
    ''' EquipePadrao untouched whatever Status or RegAtivo is.
    ''' </summary>
    Public Shared Function AtualizaregistroProfissional(x As String,
                                                        ProfissionalTP As String,
                                                        ProfissionalNM As String,
                                                        ProfissionalCPF As String,
                                                        ProfissionalAP As String,
                                                        Status As String,
                                                        RegAtivo As String,
                                                        telefone As String,
                                                        ddd As String) As Integer
        Dim Sql As New Text.StringBuilder

        Sql.AppendLine("UPDATE Profissionais")
        Sql.AppendLine("SET ProfissionalTP = @ProfissionalTP")
        Sql.AppendLine(",ProfissionalNM = @ProfissionalNM")
        Sql.AppendLine(",ProfissionalCPF = @ProfissionalCPF")
        Sql.AppendLine(",ProfissionalAP = @ProfissionalAP")
        Sql.AppendLine(",Status = @Status")
        Sql.AppendLine(",RegAtivo = @RegAtivo")
        Sql.AppendLine(",ProfissionalTelefoneNM = @ProfissionalTelefoneNM")
        Sql.AppendLine(",profissionalTelefoneDDD = @profissionalTelefoneDDD")
        Sql.AppendLine("WHERE ProfissionalID = @ProfissionalID")

        ' The connection comes back from Conexao.AbreConexao ready to use, since the command runs
        ' on it without calling Open here; the Finally block below closes and disposes it on both
        ' the success and the failure path.
        Dim conHn = Conexao.AbreConexao()
        Dim Command = New SqlClient.SqlCommand(Sql.ToString(), conHn)
        Command.CommandType = CommandType.Text

        Command.Parameters.Add("@ProfissionalTP", SqlDbType.VarChar).Value = ProfissionalTP
        Command.Parameters.Add("@ProfissionalNM", SqlDbType.VarChar).Value = ProfissionalNM
        Command.Parameters.Add("@ProfissionalCPF", SqlDbType.VarChar).Value = ProfissionalCPF
        Command.Parameters.Add("@ProfissionalAP", SqlDbType.VarChar).Value = ProfissionalAP
        Command.Parameters.Add("@Status", SqlDbType.VarChar).Value = Status
        Command.Parameters.Add("@RegAtivo", SqlDbType.VarChar).Value = RegAtivo
        Command.Parameters.Add("@ProfissionalTelefoneNM", SqlDbType.VarChar).Value = telefone
        Command.Parameters.Add("@profissionalTelefoneDDD", SqlDbType.VarChar).Value = ddd
        Command.Parameters.Add("@ProfissionalID", SqlDbType.VarChar).Value = x

        Dim dt As New DataTable

        Try
            ' ExecuteReader runs the UPDATE batch even though no rows are read. Success returns
            ' -1, and any exception is rethrown to the caller after the connection is closed.
            Command.ExecuteReader()
            Return -1
        Catch ex As Exception
            Throw ex
        Finally
            conHn.Close()
            conHn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as AtualizaregistroProfissional, but for INSERT: ProfissionalID is not listed, so
    ''' the database assigns it. On success the function returns -1, and on failure the exception
    ''' propagates after the connection is closed.
    ''' </summary>
    Public Shared Function InsereregistroProfissional(
                                ProfissionalTP As String,
                                ProfissionalNM As String,
                                ProfissionalCPF As String,
                                ProfissionalAP As String,
                                Status As String,
                                RegAtivo As String,
                                telefone As String,
                                ddd As String
                                ) As Integer
        Dim Sql As New Text.StringBuilder

        Sql.AppendLine("INSERT INTO dbo.Profissionais")
        Sql.AppendLine("    (ProfissionalNM")
        Sql.AppendLine("    ,ProfissionalTP")
        Sql.AppendLine("    ,ProfissionalCPF")
        Sql.AppendLine("    ,ProfissionalAP")
        Sql.AppendLine("    ,Status")
        Sql.AppendLine("    ,RegAtivo")
        Sql.AppendLine("    ,ProfissionalTelefoneNM")
        Sql.AppendLine("    ,profissionalTelefoneDDD)")
        Sql.AppendLine("VALUES")
        Sql.AppendLine("    (@ProfissionalNM")
        Sql.AppendLine("    ,@ProfissionalTP")
        Sql.AppendLine("    ,@ProfissionalCPF")
        Sql.AppendLine("    ,@ProfissionalAP")
        Sql.AppendLine("    ,@Status")
        Sql.AppendLine("    ,@RegAtivo")
        Sql.AppendLine("    ,@ProfissionalTelefoneNM")
        Sql.AppendLine("    ,@profissionalTelefoneDDD)")

        Dim conHn = Conexao.AbreConexao()
        Dim Command = New SqlClient.SqlCommand(Sql.ToString(), conHn)
        Command.CommandType = CommandType.Text

        Command.Parameters.Add("@ProfissionalTP", SqlDbType.VarChar).Value = ProfissionalTP
        Command.Parameters.Add("@ProfissionalNM", SqlDbType.VarChar).Value = ProfissionalNM
        Command.Parameters.Add("@ProfissionalCPF", SqlDbType.VarChar).Value = ProfissionalCPF
        Command.Parameters.Add("@ProfissionalAP", SqlDbType.VarChar).Value = ProfissionalAP
        Command.Parameters.Add("@Status", SqlDbType.VarChar).Value = Status
        Command.Parameters.Add("@RegAtivo", SqlDbType.VarChar).Value = RegAtivo
        Command.Parameters.Add("@ProfissionalTelefoneNM", SqlDbType.VarChar).Value = telefone
        Command.Parameters.Add("@profissionalTelefoneDDD", SqlDbType.VarChar).Value = ddd

        Dim dt As New DataTable

        Try
            Command.ExecuteReader()
            Return -1
        Catch ex As Exception
            Throw ex
        Finally
            conHn.Close()
            conHn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes softly: the row stays and only RegAtivo becomes 0. EquipePadrao is not touched, so
    ''' the professional stays in any team they belong to.
    ''' </summary>
    Public Shared Function ApagaRegistroProfissional(profissionalID As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "UPDATE Profissionais SET RegAtivo = 0 WHERE ProfissionalID = @profissionalID"
        AdicionaParametro(SQLStmt, "@profissionalID", profissionalID)

        Return Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

    ''' <summary>
    ''' Lists professional types with regativo '1' whose ProfissionalExibe is 'P' or 'D'; other
    ''' values of that column are left out.
    ''' </summary>
    Public Shared Function ro_Cadastro_Lista_ProfissionalTP() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From ProfissionalTP where regativo='1' AND (ProfissionalExibe='P' or ProfissionalExibe='D') order by ProfissionalDS"
        ro_Cadastro_Lista_ProfissionalTP = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    Public Shared Function ro_Info_Profissional(ProfissionalID As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From Profissionais where ProfissionalID=@profissionalID order by ProfissionalNM"
        AdicionaParametro(SQLStmt, "@profissionalID", ProfissionalID)
        ro_Info_Profissional = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Updates a professional and, when they become unavailable, also removes their team links, all
    ''' in one SQL batch on a dedicated connection. Unlike AtualizaregistroProfissional, it reports
    ''' failure as a return of 0 instead of throwing.
    ''' </summary>
    Public Shared Function ro_Atualiza_Profissional(profissionalID As String, profissionalTP As String, profissionalNM As String, profissionalCPF As String, profissionalApelido As String, telDDD As String, telNumero As String, st As String, regAtivo As String) As Integer

        Dim Sql As New Text.StringBuilder

        Sql.AppendLine("UPDATE Profissionais SET ProfissionalTP = @profissionalTP")
        Sql.AppendLine(", ProfissionalNM = @profissionalNM")
        Sql.AppendLine(", ProfissionalCPF = @profissionalCPF")
        Sql.AppendLine(", ProfissionalAP = @profissionalApelido")
        Sql.AppendLine(", Status= @Status")
        Sql.AppendLine(", RegAtivo = @regAtivo")
        Sql.AppendLine(", ProfissionalTelefoneDDD = @telDDD")
        Sql.AppendLine(", ProfissionalTelefoneNM = @telNumero")
        Sql.AppendLine("WHERE ProfissionalID = @profissionalID")

        ' When st is "I" or regAtivo is "0", a DELETE is appended to the same batch, so the
        ' professional is removed from every team in the same call. That frees them for
        ' ro_Lista_ProfissionaisDisponiveis only if they are later active with status 'd' again.
        If st = "I" Or regAtivo = "0" Then
            Sql.AppendLine("Delete from EquipePadrao where ProfissionalID = @profissionalID")
        End If

        Dim conHn = Conexao.AbreConexao()
        Dim Command = New SqlClient.SqlCommand(Sql.ToString(), conHn)
        Command.CommandType = CommandType.Text

        Command.Parameters.Add("@profissionalTP", SqlDbType.VarChar).Value = profissionalTP
        Command.Parameters.Add("@profissionalNM", SqlDbType.VarChar).Value = profissionalNM
        Command.Parameters.Add("@profissionalCPF", SqlDbType.VarChar).Value = profissionalCPF
        Command.Parameters.Add("@profissionalApelido", SqlDbType.VarChar).Value = profissionalApelido
        Command.Parameters.Add("@telDDD", SqlDbType.VarChar).Value = telDDD
        ' An empty phone number is stored as NULL instead of an empty string. If telNumero is
        ' Nothing, reading Length throws here, before the Try block, so the function raises
        ' instead of returning 0.
        Command.Parameters.Add("@telNumero", SqlDbType.VarChar).Value = IIf(telNumero.Length < 1, DBNull.Value, telNumero)
        Command.Parameters.Add("@Status", SqlDbType.VarChar).Value = st
        Command.Parameters.Add("@regAtivo", SqlDbType.VarChar).Value = regAtivo
        ' The ID is converted to Int before binding; a non-numeric value throws FormatException
        ' here, outside the Try, so it is not turned into a 0 result.
        Command.Parameters.Add("@profissionalID", SqlDbType.Int).Value = Convert.ToInt32(profissionalID)


        Try
            ' CommandBehavior.CloseConnection ties the connection to the unread reader. The
            ' Finally block below closes and disposes the connection anyway, so it is released
            ' however the batch ends.
            Command.ExecuteReader(CommandBehavior.CloseConnection)
            Return -1
        Catch ex As Exception
            ' Every database error is swallowed here and reported only as 0, so callers must check
            ' for 0 versus -1 to detect a failure.
            Return 0
        Finally
            conHn.Close()
            conHn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Uses AdicionaParametro, so a Nothing phone number or any other Nothing value is stored as an
    ''' empty string rather than NULL. The database generates the new ID, and the profissionalID
    ''' argument does not appear in the SQL.
    ''' </summary>
    Public Shared Function ro_Insere_Profissional(profissionalID As String, profissionalTP As String, profissionalNM As String, profissionalCPF As String, profissionalApelido As String, profissionalTelefoneDDD As String, profissionalTelefoneNM As String, st As String, regAtivo As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "Insert into Profissionais(ProfissionalTP,ProfissionalNM,ProfissionalCPF,ProfissionalAP, profissionalTelefoneDDD, profissionalTelefoneNM,Status,RegAtivo) values(@profissionalTP,@profissionalNM,@profissionalCPF,@profissionalApelido,@profissionalTelefoneDDD,@profissionalTelefoneNM,@st,@regAtivo)"
        AdicionaParametro(SQLStmt, "@profissionalTP", profissionalTP)
        AdicionaParametro(SQLStmt, "@profissionalNM", profissionalNM)
        AdicionaParametro(SQLStmt, "@profissionalCPF", profissionalCPF)
        AdicionaParametro(SQLStmt, "@profissionalApelido", profissionalApelido)
        AdicionaParametro(SQLStmt, "@profissionalTelefoneDDD", profissionalTelefoneDDD)
        AdicionaParametro(SQLStmt, "@profissionalTelefoneNM", profissionalTelefoneNM)
        AdicionaParametro(SQLStmt, "@st", st)
        AdicionaParametro(SQLStmt, "@regAtivo", regAtivo)
        ro_Insere_Profissional = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

#End Region

#Region "Cadastro de Veículos"

    ''' <summary>
    ''' Lists vehicle types except the four codes in the NOT IN list. Three of those codes, AVI, VIR
    ''' and VTI, are still mapped in ro_Insere_Veiculo, so they can be inserted but are not offered
    ''' by this list.
    ''' </summary>
    Public Shared Function ro_Cadastro_Lista_VeiculoTP() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From VeiculosTP WHERE VeiculoTP NOT IN ('VIR', 'VTI', 'VIT', 'AVI')"
        ro_Cadastro_Lista_VeiculoTP = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    Public Shared Function ro_Cadastro_Lista_Veiculo() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From Veiculos order by VeiculoDS"
        ro_Cadastro_Lista_Veiculo = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Runs the same query as ro_Lista_Base; both return every district, active or not, ordered by
    ''' DistritoDS.
    ''' </summary>
    Public Shared Function ro_Cadastro_Lista_Base() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From TB_DISTRITO order by DistritoDS"
        ro_Cadastro_Lista_Base = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Because of the INNER JOIN, a vehicle whose Status has no matching SituacaoCOD in
    ''' TBS_Situacao_Veiculo returns no rows, just like an unknown ID.
    ''' </summary>
    Public Shared Function ro_Info_Veiculo(veiculoID As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From Veiculos tVeic (NOLOCK)" &
                               " INNER JOIN TBS_Situacao_Veiculo tSit (NOLOCK)" &
                               " ON tVeic.Status = tSit.SituacaoCOD where tVeic.VeiculoID=@veiculoID order by tVeic.VeiculoDS"
        AdicionaParametro(SQLStmt, "@veiculoID", veiculoID)
        ro_Info_Veiculo = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' baseID goes into column distritocod, and propriedadeTP into VeiculoEmpresa; this column
    ''' mapping is the same one ro_Insere_Veiculo uses.
    ''' </summary>
    Public Shared Function ro_Atualiza_Veiculo(veiculoID As String, VeiculoTP As String, VeiculoDS As String, propriedadeTP As String, baseID As String, placaLetra As String, placaNumero As String, st As String, regAtivo As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "Update Veiculos Set VeiculoTP= @veiculoTP, distritocod=@baseID , VeiculoDS=@veiculoDS, Status=@st, VeiculoEmpresa=@propriedadeTP, PlacaLetra=@placaLetra, PlacaNumero=@placaNumero, RegAtivo=@regAtivo where VeiculoID=@veiculoID"
        AdicionaParametro(SQLStmt, "@veiculoTP", VeiculoTP)
        AdicionaParametro(SQLStmt, "@baseID", baseID)
        AdicionaParametro(SQLStmt, "@veiculoDS", VeiculoDS)
        AdicionaParametro(SQLStmt, "@st", st)
        AdicionaParametro(SQLStmt, "@propriedadeTP", propriedadeTP)
        AdicionaParametro(SQLStmt, "@placaLetra", placaLetra)
        AdicionaParametro(SQLStmt, "@placaNumero", placaNumero)
        AdicionaParametro(SQLStmt, "@regAtivo", regAtivo)
        AdicionaParametro(SQLStmt, "@veiculoID", veiculoID)
        ro_Atualiza_Veiculo = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

    ''' <summary>
    ''' Inserts a vehicle and also stores a numeric type code derived from the type string.
    ''' </summary>
    Public Shared Function ro_Insere_Veiculo(VeiculoTP As String, VeiculoDS As String, propriedadeTP As String, baseID As String, placaLetra As String, placaNumero As String, st As String, regAtivo As String) As Integer

        Dim varStr_VeiculoCod As Integer

        ' Maps each type string to a fixed number; for example "USA" gives 5. A type not listed
        ' here, such as "VIT", leaves the variable at its default of 0, so 0 is stored. The match
        ' is on the exact string, with no trimming.
        Select Case VeiculoTP
            Case "AVI"
                varStr_VeiculoCod = 1
            Case "HEL"
                varStr_VeiculoCod = 2
            Case "LAN"
                varStr_VeiculoCod = 3
            Case "MOT"
                varStr_VeiculoCod = 4
            Case "USA"
                varStr_VeiculoCod = 5
            Case "USB"
                varStr_VeiculoCod = 6
            Case "VIR"
                varStr_VeiculoCod = 7
            Case "VTI"
                varStr_VeiculoCod = 8
        End Select
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        ' The numeric code is placed into the SQL text as a quoted literal, for example '5',
        ' rather than bound as a parameter; the remaining values are parameters.
        SQLStmt.CommandText = "Insert into Veiculos(VeiculoTP,distritocod, VeiculoDS, PlacaLetra, PlacaNumero, Status, VeiculoEmpresa, RegAtivo, ID_VeiculoTP) values(@veiculoTP,@baseID ,@veiculoDS,@placaLetra,@placaNumero,@st,@propriedadeTP,@regAtivo,'" & varStr_VeiculoCod & "')"
        AdicionaParametro(SQLStmt, "@veiculoTP", VeiculoTP)
        AdicionaParametro(SQLStmt, "@baseID", baseID)
        AdicionaParametro(SQLStmt, "@veiculoDS", VeiculoDS)
        AdicionaParametro(SQLStmt, "@placaLetra", placaLetra)
        AdicionaParametro(SQLStmt, "@placaNumero", placaNumero)
        AdicionaParametro(SQLStmt, "@st", st)
        AdicionaParametro(SQLStmt, "@propriedadeTP", propriedadeTP)
        AdicionaParametro(SQLStmt, "@regAtivo", regAtivo)
        ro_Insere_Veiculo = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

#End Region

#Region "Consulta Equipe"

    ''' <summary>
    ''' Returns the team's members, each displayed as name followed by the type description in
    ''' parentheses, for example NAME(DESCRIPTION), together with ProfissionalID. Because every join
    ''' is inner, a professional whose type has no ProfissionalTP row is left out.
    ''' </summary>
    Public Shared Function ro_Lista_Profissionais_Alocados_Equipe(equipeID As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "select p.ProfissionalNM + '(' + pt.ProfissionalDS + ')' as ProfissionalNM, p.ProfissionalID from Equipes e inner join EquipePadrao ep on (e.EquipeID = ep.EquipeID  and e.EquipeID = @equipeID) inner join Profissionais p on (ep.ProfissionalID = p.ProfissionalID) inner join ProfissionalTP pt on (p.ProfissionalTP = pt.ProfissionalTP)  order by ProfissionalNM"
        AdicionaParametro(SQLStmt, "@equipeID", equipeID)
        ro_Lista_Profissionais_Alocados_Equipe = Acesso_Dados.ExecuteReader(SQLStmt)

    End Function

    ''' <summary>
    ''' Offers professionals of one type who are active, have status 'd' and belong to no team at
    ''' all, not just to this one. Allocating someone with ro_Configura_Equipe therefore removes
    ''' them from later results.
    ''' </summary>
    Public Shared Function ro_Lista_ProfissionaisDisponiveis(profissionalTP As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "select ProfissionalNM as PROF_NAME, ProfissionalID as PROF_ID from dbo.Profissionais " &
                                " where status = 'd' and RegAtivo=1 and ProfissionalTP = @profissionalTP " &
                                " and  profissionalid not in (select profissionalid from equipepadrao) order by PROF_NAME"
        AdicionaParametro(SQLStmt, "@profissionalTP", profissionalTP)


        ro_Lista_ProfissionaisDisponiveis = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function


    ''' <summary>
    ''' Removes every EquipePadrao row of the team. After this call the team has no members until
    ''' ro_Configura_Equipe inserts them again, one call per professional.
    ''' </summary>
    Public Shared Function ro_Desmonta_Equipe(equipeID As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "delete from equipepadrao where equipeid = @equipeID"
        AdicionaParametro(SQLStmt, "@equipeID", equipeID)
        ro_Desmonta_Equipe = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function


    ''' <summary>
    ''' Adds one professional to a team with RegAtivo fixed at 1. Nothing here checks for an
    ''' existing link, so a duplicate depends on the table's own constraints.
    ''' </summary>
    Public Shared Function ro_Configura_Equipe(equipeID As String, profissionalID As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "insert into equipepadrao (EquipeID, ProfissionalID, RegAtivo) values (@equipeID, @profissionalID, 1) "
        AdicionaParametro(SQLStmt, "@equipeID", equipeID)
        AdicionaParametro(SQLStmt, "@profissionalID", profissionalID)
        ro_Configura_Equipe = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

#End Region

#Region "Cadastro de Base"

    Public Shared Function ro_Lista_Base() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT * From TB_DISTRITO order by DistritoDS"
        ro_Lista_Base = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Because of the INNER JOIN, a district whose Cod_Municipio has no row in TBS_Municipios_IBGE
    ''' returns nothing, just like an unknown code.
    ''' </summary>
    Public Shared Function ro_Info_Base(baseID As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT tDist.*, tIBGE.Cod_Municipio, tIBGE.Municipio From TB_DISTRITO tDist (nolock) inner join TBS_Municipios_IBGE tIBGE (nolock) on tDist.Cod_Municipio=tIBGE.Cod_Municipio where tDist.DistritoCOD = @baseID order by DistritoDS"
        AdicionaParametro(SQLStmt, "@baseID", baseID)

        ro_Info_Base = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

#End Region

#Region "Situação do Veículo"

    ''' <summary>
    ''' Returns only the Status column of one vehicle, or an empty table for an unknown ID.
    ''' </summary>
    Public Shared Function ro_SelecionaStatusVeic(veiculoID As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "Select Status from Veiculos where veiculoID =@veiculoID"
        AdicionaParametro(SQLStmt, "@veiculoID", veiculoID)
        ro_SelecionaStatusVeic = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Rewrites the municipality, description and active flag of the district identified by
    ''' DistritoCOD.
    ''' </summary>
    Public Shared Function ro_Atualiza_Base(baseID As String, baseDS As String, municipioID As String, regAtivo As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "Update TB_DISTRITO Set cod_municipio = @municipioID , DistritoDS=@baseDS, RegAtivo=@regAtivo where DistritoCOD=@baseID"
        AdicionaParametro(SQLStmt, "@municipioID", municipioID)
        AdicionaParametro(SQLStmt, "@baseDS", baseDS)
        AdicionaParametro(SQLStmt, "@regAtivo", regAtivo)
        AdicionaParametro(SQLStmt, "@baseID", baseID)
        ro_Atualiza_Base = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

    Public Shared Function ro_Insere_Base(baseDS As String, municipioID As String, regAtivo As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        ' DTHR is formatted from the application machine's clock as yyyy/MM/dd HH:mm:ss and
        ' embedded as a literal, so the database has to accept that text as a date.
        SQLStmt.CommandText = "insert into TB_DISTRITO (cod_municipio, DistritoDS, DTHR, REGATIVO) Values (@municipioID, @baseDS , '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "' , @regAtivo)"
        AdicionaParametro(SQLStmt, "@municipioID", municipioID)
        AdicionaParametro(SQLStmt, "@baseDS", baseDS)
        AdicionaParametro(SQLStmt, "@regAtivo", regAtivo)

        ro_Insere_Base = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function


    ''' <summary>
    ''' Lists the situations a vehicle may move to next: the rows of TBS_Situacao_Condicao whose
    ''' current code equals the vehicle's Status, limited to situations with RegistroST '1'.
    ''' </summary>
    Public Shared Function ro_Lista_SituacaoVeiculo(veiculoID As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        ' One further code is excluded based on the vehicle's previous status: if StatusAnt is
        ' 'L', then 'P' is removed, and otherwise 'L' is removed, including when StatusAnt is
        ' NULL. If the vehicle ID does not exist, the subquery yields NULL and the comparison
        ' returns no rows.
        SQLStmt.CommandText = "SELECT tSit.SituacaoCOD,tSit.SituacaoDS FROM dbo.TBS_Situacao_Condicao tCond (NOLOCK)" &
                                " INNER JOIN TBS_Situacao_Veiculo tSit (NOLOCK)" &
                                " ON tSit.SituacaoCOD = tCond.SituacaoPossivelCOD where tSit.RegistroST ='1' and tCond.SituacaoAtualCOD = (select status from veiculos where veiculoid=@veiculoID) " &
                                " and tCond.SituacaoPossivelCOD <> (select  case when statusant='L' then 'P' else 'L' End as status from veiculos where veiculoid = @veiculoID)"
        AdicionaParametro(SQLStmt, "@veiculoID", veiculoID)

        ro_Lista_SituacaoVeiculo = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Changes a vehicle's status and logs the change in one batch. stO is the prior status and st
    ''' the new one, so the caller must pass the value read before the update, for example from
    ''' ro_SelecionaStatusVeic.
    ''' </summary>
    Public Shared Function ro_Atualiza_Situacao_Veiculo(veiculoID As String, st As String, stO As String, operadorID As String) As Integer
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "Update Veiculos Set Status=@st where VeiculoID=@veiculoID"
        ' The INSERT is appended to the same command text, so both statements reach the server in
        ' one batch; the caller gets a single ExecuteNoneQuery result for both.
        SQLStmt.CommandText = SQLStmt.CommandText & " insert into Historico_Situacao_Veiculo (veiculoID, StatusDO, StatusD1, operadorID, RegistroDTHR) "
        SQLStmt.CommandText = SQLStmt.CommandText & " values ( "
        SQLStmt.CommandText = SQLStmt.CommandText & "@veiculoID,"
        SQLStmt.CommandText = SQLStmt.CommandText & "@stO,"
        SQLStmt.CommandText = SQLStmt.CommandText & "@st,"
        SQLStmt.CommandText = SQLStmt.CommandText & "@operadorID,"
        ' As in ro_Insere_Base, the history timestamp comes from the application clock as a
        ' literal string, not from getdate().
        SQLStmt.CommandText = SQLStmt.CommandText & "'" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "')"
        AdicionaParametro(SQLStmt, "@st", st)
        AdicionaParametro(SQLStmt, "@veiculoID", veiculoID)
        AdicionaParametro(SQLStmt, "@stO", stO)
        AdicionaParametro(SQLStmt, "@operadorID", operadorID)
        ro_Atualiza_Situacao_Veiculo = Acesso_Dados.ExecuteNoneQuery(SQLStmt)
    End Function

#End Region

#Region "Itens retidoss"
    ''' <summary>
    ''' Returns only the code and description columns of every item, including inactive ones, since
    ''' REGISTROST is not filtered.
    ''' </summary>
    Public Shared Function ro_Cadastro_Itens() As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT ItemVeiculoCOD, ItemVeiculoDS From TB_ITEM_VEICULO order by ItemVeiculoDS"
        ro_Cadastro_Itens = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function


    ''' <summary>
    ''' Lists the items still held for a vehicle: rows whose DEVOLVIDO is NULL, joined to their
    ''' description, with UNIDADE per row. Items already returned drop out once DEVOLVIDO is set.
    ''' </summary>
    Public Shared Function ro_busca_itens(str_veiculoCOD As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT VEICULO_ITEMRETIDO.UNIDADE,VEICULO_ITEMRETIDO.ITEMRETIDOCOD, TB_ITEM_VEICULO.ITEMVEICULODS FROM VEICULO_ITEMRETIDO INNER JOIN TB_ITEM_VEICULO ON VEICULO_ITEMRETIDO.ITEMRETIDOCOD = TB_ITEM_VEICULO.ITEMVEICULOCOD WHERE VEICULO_ITEMRETIDO.VEICULOID=@veiculoCOD AND DEVOLVIDO is null order by TB_ITEM_VEICULO.itemveiculods"
        AdicionaParametro(SQLStmt, "@veiculoCOD", str_veiculoCOD)
        ro_busca_itens = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

#End Region

End Class

''' <summary>
''' Holds occurrence checks that reuse ro.AdicionaParametro for binding.
''' </summary>
Public Class rs

#Region "Regulação Médica"

    ''' <summary>
    ''' Tests whether the destination operator of the occurrence's first victim entry has the given
    ''' professional type; the lowest VITIMAID for that OcorrenciaID counts as first. Each match
    ''' yields a row containing 1, so an empty table means no match, and several matching positions
    ''' yield several rows. The column name ProfisionalTP is used as written here.
    ''' </summary>
    Public Shared Function rs_regulacao_profissional(strOcorrenciaID As String, strProfissionalTP As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT 1 " &
                                " FROM PosicaoOcorrencias" &
                                " INNER JOIN OperadoresDados " &
                                " on  OperadoresDados.OperadorID = PosicaoOcorrencias.OperadorDestino" &
                                " where  OcorrenciaID=@ocorrenciaID" &
                                " and Operadoresdados.ProfisionalTP=@profissionalTP" &
                                " AND VITIMAID = (SELECT MIN(VITIMAID) FROM PosicaoOcorrencias WHERE OcorrenciaID=@ocorrenciaID)"
        ro.AdicionaParametro(SQLStmt, "@ocorrenciaID", strOcorrenciaID)
        ro.AdicionaParametro(SQLStmt, "@profissionalTP", strProfissionalTP)
        rs_regulacao_profissional = Acesso_Dados.ExecuteReader(SQLStmt)
    End Function

    ''' <summary>
    ''' Identical to rs_regulacao_profissional except that it joins on OperadorOrigem, so it checks
    ''' the operator who sent the position rather than the one who received it.
    ''' </summary>
    Public Shared Function rs_regulacao_profissional_med(strOcorrenciaID As String, strProfissionalTP As String) As DataTable
        Dim SQLStmt As Common.DbCommand = Acesso_Dados.CreateCommand()
        SQLStmt.CommandText = "SELECT 1 " &
                                " FROM PosicaoOcorrencias" &
                                " INNER JOIN OperadoresDados " &
                                " on  OperadoresDados.OperadorID = PosicaoOcorrencias.OperadorOrigem" &
                                " where  OcorrenciaID=@ocorrenciaID" &
                                " and Operadoresdados.ProfisionalTP=@profissionalTP" &
                                " AND VITIMAID = (SELECT MIN(VITIMAID) FROM PosicaoOcorrencias WHERE OcorrenciaID=@ocorrenciaID)"
        ro.AdicionaParametro(SQLStmt, "@ocorrenciaID", strOcorrenciaID)
        ro.AdicionaParametro(SQLStmt, "@profissionalTP", strProfissionalTP)
        rs_regulacao_profissional_med = Acesso_Dados.ExecuteReader(SQLStmt)

    End Function


#End Region

End Class
