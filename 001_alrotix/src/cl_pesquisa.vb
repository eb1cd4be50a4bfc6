Option Explicit On

Imports System.Text
Imports System.Data.SqlClient

''' <summary>
''' Runs the occurrence searches against SQL Server. The two paged methods share the query text from
''' strSQL and the parameter binding from AdicionaParametrosPesquisa. The Friend methods build their
''' own typed SqlCommand on a connection from Conexao.AbreConexao and close that connection in a
''' Finally block.
''' </summary>
Public Class cl_pesquisa


    ''' <summary>
    ''' Returns operator names and IDs sorted by name, leaving out five fixed OperadorID values. The
    ''' query takes no parameters.
    ''' </summary>
    Public Shared Function pesq_lista_operador() As DataTable
        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select OperadorNM, OperadorID from OperadoresDados Where OperadorID <> 91 and OperadorID <> 92 and OperadorID <> 93 and OperadorID <> 94 and OperadorID <> 99 order by OperadorNM"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Shared Function strSQL(ByVal strTelefoneDDD As String, ByVal strTelefoneNM As String, ByVal operadorID As String, ByVal dataInicial As String, ByVal dataFinal As String, ByVal str_NM_Oco As String)
        Dim strAux As String = ""

        ' Matches on the last four characters of OcorrenciaID, for example input "0123" against an
        ' ID ending in 0123. The check is not trimmed, so a string of spaces still adds this
        ' filter.
        If str_NM_Oco <> "" Then
            strAux = " and Right(Ocorrencia.OcorrenciaID,4) = @nmOco"
        End If


        ' Trim from Microsoft.VisualBasic turns Nothing into "", so a missing phone part counts as
        ' blank here. VB's And evaluates both sides. This branch needs both phone parts and a real
        ' operator, and filters on all three.
        If Trim(strTelefoneDDD) <> "" And Trim(strTelefoneNM) <> "" And operadorID <> "0" Then
            ' DENSE_RANK gives every row of one occurrence the same number, even when the
            ' Solicitante join repeats it. DISTINCT then merges those copies, so Row runs 1, 2, 3…
            ' with no gaps, newest first. The paging wrapper filters on that column.
            ' PosicaoOcorrencias is reduced to distinct (OcorrenciaID, OperadorDestino) pairs so
            ' that repeated position rows don't multiply results.
            strSQL = "SELECT DISTINCT DENSE_RANK() OVER(ORDER BY dthr DESC, Ocorrencia.OcorrenciaID DESC) AS Row, Ocorrencia.OcorrenciaID AS OcorrenciaID,CLASSIFICACAO_RISCO.riscocor,Ocorrencia.OcorrenciaApelido, Ocorrencia.DTHR, Ocorrencia.telefoneDDD, Ocorrencia.telefoneNM" _
                    & " FROM (Ocorrencia INNER JOIN Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID) INNER JOIN (SELECT DISTINCT OcorrenciaID, OperadorDestino FROM PosicaoOcorrencias) PosicaoOcorrencias ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID " _
                    & " INNER JOIN CLASSIFICACAO_RISCO (nolock) on CLASSIFICACAO_RISCO.riscocod = Ocorrencia.riscocod " _
                    & "WHERE (((Ocorrencia.DtHr) >= @dataInicial) and ((Ocorrencia.DtHr) <= @dataFinal) AND ((Ocorrencia.TelefoneDDD)=@telefoneDDD) AND ((Ocorrencia.TelefoneNM)=@telefoneNM) AND ((PosicaoOcorrencias.OperadorDestino)=@operadorID)) " & strAux

        ElseIf Trim(strTelefoneDDD) <> "" And Trim(strTelefoneNM) <> "" And operadorID = "0" Then
            ' Both phone parts are given but operadorID is "0", so the PosicaoOcorrencias join is
            ' left out and any operator matches.
            strSQL = "SELECT DISTINCT DENSE_RANK() OVER(ORDER BY dthr DESC, Ocorrencia.OcorrenciaID DESC) AS Row, Ocorrencia.OcorrenciaID AS OcorrenciaID,CLASSIFICACAO_RISCO.riscocor,Ocorrencia.OcorrenciaApelido, Ocorrencia.DTHR, Ocorrencia.telefoneDDD, Ocorrencia.telefoneNM" _
                   & " FROM Ocorrencia INNER JOIN Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID" _
                   & " INNER JOIN CLASSIFICACAO_RISCO (nolock) on CLASSIFICACAO_RISCO.riscocod = Ocorrencia.riscocod " _
                   & "WHERE ( ((Ocorrencia.DtHr) >= @dataInicial) and ((Ocorrencia.DtHr) <= @dataFinal) AND ((ocorrencia.TelefoneDDD)=@telefoneDDD) AND ((Ocorrencia.TelefoneNM)=@telefoneNM)) " & strAux

        ElseIf (Trim(strTelefoneDDD) = "" Or Trim(strTelefoneNM) = "") And operadorID <> "0" Then
            ' An operator is chosen and at least one phone part is blank. The phone is then
            ' ignored completely, so DDD "11" with an empty number filters by operator and dates
            ' only.
            strSQL = "SELECT DISTINCT DENSE_RANK() OVER(ORDER BY dthr DESC, Ocorrencia.OcorrenciaID DESC) AS Row, Ocorrencia.OcorrenciaID AS OcorrenciaID,CLASSIFICACAO_RISCO.riscocor,Ocorrencia.OcorrenciaApelido, Ocorrencia.DTHR, Ocorrencia.telefoneDDD, Ocorrencia.telefoneNM" _
                    & " FROM (Ocorrencia INNER JOIN Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID) INNER JOIN (SELECT DISTINCT OcorrenciaID, OperadorDestino FROM PosicaoOcorrencias) PosicaoOcorrencias ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID " _
                    & " INNER JOIN CLASSIFICACAO_RISCO (nolock) on CLASSIFICACAO_RISCO.riscocod = Ocorrencia.riscocod " _
                    & "WHERE ( ((Ocorrencia.DtHr) >= @dataInicial) and ((Ocorrencia.DtHr) <= @dataFinal) AND ((PosicaoOcorrencias.OperadorDestino)=@operadorID)) " & strAux

        Else
            ' No operator and an incomplete phone: only the date range, plus the optional
            ' occurrence-number filter, applies.
            strSQL = "SELECT DISTINCT DENSE_RANK() OVER(ORDER BY dthr DESC, Ocorrencia.OcorrenciaID DESC) AS Row, Ocorrencia.OcorrenciaID AS OcorrenciaID,CLASSIFICACAO_RISCO.riscocor,Ocorrencia.OcorrenciaApelido, Ocorrencia.DTHR, Ocorrencia.telefoneDDD, Ocorrencia.telefoneNM" _
                    & " FROM Ocorrencia INNER JOIN Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID " _
                    & " INNER JOIN CLASSIFICACAO_RISCO (nolock) on CLASSIFICACAO_RISCO.riscocod = Ocorrencia.riscocod " _
                    & "WHERE ( ((Ocorrencia.DtHr) >= @dataInicial) and ((Ocorrencia.DtHr) <= @dataFinal))" & strAux

        End If

        Return strSQL

    End Function

    ''' <summary>
    ''' Binds all six placeholders whatever variant strSQL picked, so every name the chosen text may
    ''' reference has a value. The text and the parameters must be built from the same argument
    ''' values.
    ''' </summary>
    Private Shared Sub AdicionaParametrosPesquisa(ByVal cmd As Common.DbCommand, ByVal strTelefoneDDD As String, ByVal strTelefoneNM As String, ByVal operadorID As String, ByVal dataInicial As String, ByVal dataFinal As String, ByVal str_NM_Oco As String)
        ' The dates arrive as text. Adding the start and end times makes the range cover the whole
        ' final day: a dataFinal value d is sent as d & " 23:59:59". The database converts the
        ' text when comparing with DtHr.
        AdicionaParametro(cmd, "@dataInicial", dataInicial & " 00:00:00")
        AdicionaParametro(cmd, "@dataFinal", dataFinal & " 23:59:59")
        AdicionaParametro(cmd, "@telefoneDDD", strTelefoneDDD)
        AdicionaParametro(cmd, "@telefoneNM", strTelefoneNM)
        AdicionaParametro(cmd, "@operadorID", operadorID)
        AdicionaParametro(cmd, "@nmOco", str_NM_Oco)
    End Sub

    ''' <summary>
    ''' Creates the parameter through the command itself, so it works with whatever provider
    ''' Acesso_Dados supplies. Nothing becomes "", so the parameter value is never null.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal cmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nome
        parametro.Value = If(valor, "")
        cmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' Metodo para pesquisar as ocorrencias com os parametros da pesquisa
    ''' </summary>
    ''' <returns>DataTable com as ocorrencias encontradas</returns>
    Friend Shared Function ListaDeOcorrencias(ByVal dataInicial As Date,
                                                   ByVal dataFinal As Date,
                                                   ByVal cod_DDD As String,
                                                   ByVal nu_telefone As String,
                                                   ByVal cod_ocorrencia As String,
                                                   ByVal operadorID As String) As DataTable

        ' The SQL below is built in pieces, and the parameters at the end are added under the same
        ' conditions. Changing a condition in one place means changing its partner in the other,
        ' or a placeholder is left without a value. cod_DDD, nu_telefone and cod_ocorrencia must
        ' not be Nothing, because .Trim is called on them.
        Dim sqlComando As New SqlDataAdapter
        Dim Sql As New StringBuilder

        Sql.AppendLine(" SELECT DISTINCT Ocorrencia.OcorrenciaID AS OcorrenciaID, ")
        Sql.AppendLine(" Ocorrencia.OcorrenciaApelido, ")
        Sql.AppendLine(" Ocorrencia.DTHR, ")
        ' Formats the phone as "(DDD) number", for example DDD 11 and number 5555 give "(11)
        ' 5555". Under SQL Server's default null handling, a NULL in either column makes Telefone
        ' NULL.
        Sql.AppendLine(" + '(' + Ocorrencia.telefoneDDD + ') ' + Ocorrencia.telefoneNM AS Telefone ")
        Sql.AppendLine(" FROM Ocorrencia ")
        ' The operator join is added only when an operator is chosen. An occurrence with several
        ' matching position rows then appears several times, and SELECT DISTINCT collapses those
        ' copies.
        If operadorID <> "0" Then
            Sql.AppendLine(" INNER JOIN PosicaoOcorrencias ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID ")
        End If
        Sql.AppendLine(" WHERE ((Ocorrencia.DtHr) >= @dataInicial) AND (Ocorrencia.DtHr <= @dataFinal) ")
        ' The phone filter needs both parts non-blank after trimming. With only one part filled,
        ' the phone is ignored.
        If cod_DDD.Trim <> "" And nu_telefone.Trim <> "" Then
            Sql.AppendLine(" AND ((Ocorrencia.TelefoneDDD) = @cod_DDD) ")
            Sql.AppendLine(" AND ((Ocorrencia.TelefoneNM) = @nu_telefone) ")
        End If
        ' cod_ocorrencia is bound as BigInt. SQL Server therefore converts the four-character
        ' string from Right to a number: input "0123" is sent as 123, and an ID ending in 0123
        ' gives '0123' → 123, which matches.
        If cod_ocorrencia.Trim.Length > 0 Then
            Sql.AppendLine(" AND (Right(Ocorrencia.OcorrenciaID,4) = @cod_ocorrencia) ")
        End If

        If operadorID <> "0" Then
            Sql.AppendLine(" AND (PosicaoOcorrencias.OperadorDestino = @operadorID) ")
        End If

        Sql.AppendLine(" ORDER BY Ocorrencia.DtHr DESC ")

        ' The connection obtained here is closed and disposed in the Finally block below, whether
        ' Fill succeeds or throws.
        Dim cnn = Conexao.AbreConexao

        Dim cmm As New SqlClient.SqlCommand(Sql.ToString, cnn)

        cmm.CommandType = CommandType.Text
        ' Here the dates are real DateTime values sent exactly as given. dataFinal is not pushed
        ' to the end of the day, so a value at midnight leaves out later records from that day.
        cmm.Parameters.Add("@dataInicial", SqlDbType.DateTime).Value = dataInicial
        cmm.Parameters.Add("@dataFinal", SqlDbType.DateTime).Value = dataFinal
        If operadorID <> "0" Then
            ' Any operadorID other than "0" must parse as Int32, or Convert.ToInt32 throws before
            ' the query runs.
            cmm.Parameters.Add("@operadorID", SqlDbType.Int).Value = Convert.ToInt32(operadorID)
        End If
        If cod_DDD.Trim <> "" And nu_telefone.Trim <> "" Then
            cmm.Parameters.Add("@cod_DDD", SqlDbType.VarChar).Value = cod_DDD.Trim
            cmm.Parameters.Add("@nu_telefone", SqlDbType.VarChar).Value = nu_telefone.Trim
        End If
        If cod_ocorrencia.Trim.Length > 0 Then
            ' A non-numeric cod_ocorrencia makes Convert.ToInt64 throw a FormatException before
            ' any database call.
            cmm.Parameters.Add("@cod_ocorrencia", SqlDbType.BigInt).Value = Convert.ToInt64(cod_ocorrencia.Trim)
        End If

        Dim dtResultado As New DataTable
        Try
            sqlComando.SelectCommand = cmm
            sqlComando.Fill(dtResultado)
            Return dtResultado
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            sqlComando.Dispose()
            cnn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns one page of the search. The page size n is read from the VALOR column of the first
    ''' row of cl_geral.intNumeroRegistroPagina and placed into the text as TOP n. The result has at
    ''' most n rows whose Row is at least nlinha; for example, VALOR 10 and nlinha "21" give up to
    ''' ten rows ranked 21 or higher.
    ''' </summary>
    Public Shared Function busca_pesquisa_ocorrrencia(ByVal nlinha As String, ByVal strTelefoneDDD As String, ByVal strTelefoneNM As String, ByVal operadorID As String, ByVal dataInicial As String, ByVal dataFinal As String, ByVal str_NM_Oco As String) As DataTable
        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT TOP " & cl_geral.intNumeroRegistroPagina.Rows(0)("VALOR") & " tb.* FROM ( " & strSQL(strTelefoneDDD, strTelefoneNM, operadorID, dataInicial, dataFinal, str_NM_Oco) & ") AS tb WHERE tb.row >= @nlinha"
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = "@nlinha"
        ' nlinha is bound as text, with Nothing turned into "". The database compares it with the
        ' numeric Row column.
        parametro.Value = If(nlinha, "")
        cmd.Parameters.Add(parametro)
        AdicionaParametrosPesquisa(cmd, strTelefoneDDD, strTelefoneNM, operadorID, dataInicial, dataFinal, str_NM_Oco)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Counts the distinct ranked rows for the same filters, so a caller can work out the number of
    ''' pages. The result is a one-row table with the column valor.
    ''' </summary>
    Public Shared Function intBuscaTotalRegistros(ByVal nlinha As Integer, ByVal strTelefoneDDD As String, ByVal strTelefoneNM As String, ByVal operadorID As String, ByVal dataInicial As String, ByVal dataFinal As String, ByVal str_NM_Oco As String) As DataTable
        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT count(*) as valor  FROM ( " & strSQL(strTelefoneDDD, strTelefoneNM, operadorID, dataInicial, dataFinal, str_NM_Oco) & ") AS tb"
        AdicionaParametrosPesquisa(cmd, strTelefoneDDD, strTelefoneNM, operadorID, dataInicial, dataFinal, str_NM_Oco)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Metodo para pesquisar as ocorrencias em aberto com os parametros da pesquisa
    ''' </summary>
    ''' <returns>DataTable com as ocorrencias encontradas</returns>
    Friend Shared Function ListaDeOcorrenciasCorrigir(ByVal dataInicial As Date,
                                                   ByVal dataFinal As Date,
                                                   ByVal cod_DDD As String,
                                                   ByVal nu_telefone As String,
                                                   ByVal cod_ocorrencia As String,
                                                   ByVal veiculo As Integer) As DataTable

        ' Like ListaDeOcorrencias but with no operator filter, and it returns only occurrences
        ' with no OcorrenciaFinalDT. When veiculo is 2, it also requires a linked vehicle.
        Dim sqlComando As New SqlDataAdapter
        Dim Sql As New StringBuilder

        Sql.AppendLine(" SELECT DISTINCT ")
        Sql.AppendLine(" Ocorrencia.OcorrenciaID AS OcorrenciaID, ")
        Sql.AppendLine(" Ocorrencia.OcorrenciaApelido, ")
        Sql.AppendLine(" Ocorrencia.DTHR, ")
        Sql.AppendLine(" + '(' + Ocorrencia.telefoneDDD + ') ' + Ocorrencia.telefoneNM AS Telefone ")
        Sql.AppendLine(" FROM Ocorrencia ")
        ' For any value other than 2, the vehicle tables are not joined and the status filter
        ' below is not added either. Each linked vehicle repeats the occurrence row, and DISTINCT
        ' merges those copies because no vehicle column is selected.
        If veiculo = 2 Then 'Habilita um JOIN comentado se pesquisa tiver veiculo
            Sql.AppendLine(" INNER JOIN FORMEQUIPE_OcorrenciaVeiculoProfissional ")
            Sql.AppendLine(" ON FORMEQUIPE_OcorrenciaVeiculoProfissional.OcorrenciaID = Ocorrencia.OcorrenciaID ")
            Sql.AppendLine(" INNER JOIN Veiculos ")
            Sql.AppendLine(" ON Veiculos.VeiculoID = FORMEQUIPE_OcorrenciaVeiculoProfissional.VeiculoID ")
        End If
        Sql.AppendLine(" WHERE ((Ocorrencia.DtHr) >= @dataInicial) AND (Ocorrencia.DtHr <= @dataFinal) ")
        ' This condition must stay identical to the one that adds @cod_DDD and @nu_telefone
        ' further down.
        If cod_DDD.Trim IsNot String.Empty And nu_telefone.Trim IsNot String.Empty Then
            Sql.AppendLine(" AND ((Ocorrencia.TelefoneDDD) = @cod_DDD) ")
            Sql.AppendLine(" AND ((Ocorrencia.TelefoneNM) = @nu_telefone) ")
        End If

        If cod_ocorrencia.Trim.Length > 0 Then
            Sql.AppendLine(" AND (Right(Ocorrencia.OcorrenciaID,4) = @cod_ocorrencia) ")
        End If


        ' Always applied: only occurrences with no OcorrenciaFinalDT are listed.
        Sql.AppendLine(" AND (Ocorrencia.OcorrenciaFinalDT IS NULL) ")

        ' Paired with the join above: this filter is only valid when the Veiculos table has been
        ' joined.
        If veiculo = 2 Then 'Habilita um JOIN comentado se pesquisa tiver veiculo   
            Sql.AppendLine(" AND (Veiculos.Status NOT IN ('L')) ")
        End If

        Sql.AppendLine(" ORDER BY Ocorrencia.DtHr DESC ")


        Dim cnn = Conexao.AbreConexao

        Dim cmm As New SqlClient.SqlCommand(Sql.ToString, cnn)

        cmm.CommandType = CommandType.Text
        cmm.Parameters.Add("@dataInicial", SqlDbType.DateTime).Value = dataInicial
        cmm.Parameters.Add("@dataFinal", SqlDbType.DateTime).Value = dataFinal
        If cod_DDD.Trim IsNot String.Empty And nu_telefone.Trim IsNot String.Empty Then
            cmm.Parameters.Add("@cod_DDD", SqlDbType.VarChar).Value = cod_DDD.Trim
            cmm.Parameters.Add("@nu_telefone", SqlDbType.VarChar).Value = nu_telefone.Trim
        End If

        If cod_ocorrencia.Trim.Length > 0 Then
            ' As in ListaDeOcorrencias, the code must parse as Int64, and Right's string result is
            ' converted to a number before it is compared.
            cmm.Parameters.Add("@cod_ocorrencia", SqlDbType.BigInt).Value = Convert.ToInt64(cod_ocorrencia.Trim)
        End If

        Dim dtResultado As New DataTable
        Try
            sqlComando.SelectCommand = cmm
            sqlComando.Fill(dtResultado)
            Return dtResultado
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            sqlComando.Dispose()
            cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the occurrence is open and, for at least one of its vehicles not in status
    ''' 'L', it is that vehicle's latest open occurrence. Example: vehicle V is linked to open
    ''' occurrences A and, later, B. For A the inner subquery picks B, so V doesn't count; for B it
    ''' returns True.
    ''' </summary>
    Friend Shared Function PossuiVeiculo(ByVal OcorrenciaId As String) As Boolean

        ' Comando para selecionar veiculos de ocorrencia
        Dim comandoSel As New StringBuilder()
        ' DtHr belongs to the occurrence, so it is the same for every row here. The DISTINCT
        ' therefore leaves one row per vehicle.
        comandoSel.AppendLine("SELECT distinct")
        comandoSel.AppendLine("    Veiculos.VeiculoID,")
        comandoSel.AppendLine("    Ocorrencia.DtHr")
        comandoSel.AppendLine("FROM Ocorrencia")
        comandoSel.AppendLine("    INNER JOIN FORMEQUIPE_OcorrenciaVeiculoProfissional")
        comandoSel.AppendLine(vbTab & vbTab & "ON FORMEQUIPE_OcorrenciaVeiculoProfissional.OcorrenciaID = Ocorrencia.OcorrenciaID")
        comandoSel.AppendLine(vbTab & "INNER JOIN Veiculos")
        comandoSel.AppendLine(vbTab & "    ON Veiculos.VeiculoID = FORMEQUIPE_OcorrenciaVeiculoProfissional.VeiculoID")
        comandoSel.AppendLine("WHERE (Ocorrencia.OcorrenciaID = @ocorrenciaId)")
        comandoSel.AppendLine("    AND (Ocorrencia.OcorrenciaFinalDT IS NULL)")
        comandoSel.AppendLine(vbTab & "AND (Veiculos.Status not in ('L'))")
        comandoSel.AppendLine("ORDER BY Ocorrencia.DtHr DESC")

        ' Comando para selecionar informaçoes da ocorrencia com veiculos
        Dim comandoDet As New StringBuilder()

        ' One connection serves the outer query and every inner command. dt.Load reads the outer
        ' reader to the end before the loop starts.
        Dim cnn = Conexao.AbreConexao

        Dim cmm As New SqlClient.SqlCommand(comandoSel.ToString, cnn)

        cmm.CommandType = CommandType.Text
        ' OcorrenciaId must parse as Int64 or this line throws. The inner command below sends the
        ' same id as VarChar instead.
        cmm.Parameters.Add("@ocorrenciaId", SqlDbType.BigInt).Value = Convert.ToInt64(OcorrenciaId)

        Dim reader As SqlClient.SqlDataReader
        Try
            reader = cmm.ExecuteReader()
            If reader.HasRows Then
                Dim dt As New DataTable
                dt.Load(reader)

                For Each linha As DataRow In dt.Rows
                    ' The text is rebuilt the same way on each pass; only @veiculoId changes
                    ' between vehicles.
                    comandoDet.Clear()
                    comandoDet.AppendLine("SELECT DISTINCT")
                    comandoDet.AppendLine("    Ocorrencia.OcorrenciaID AS OcorrenciaID, ")
                    comandoDet.AppendLine("    Ocorrencia.OcorrenciaApelido, ")
                    comandoDet.AppendLine("    Ocorrencia.DTHR, ")
                    comandoDet.AppendLine("    + '(' + Ocorrencia.telefoneDDD + ') ' + Ocorrencia.telefoneNM AS Telefone")
                    comandoDet.AppendLine("FROM ocorrencia")
                    comandoDet.AppendLine("    INNER JOIN FORMEQUIPE_OcorrenciaVeiculoProfissional")
                    comandoDet.AppendLine("        ON FORMEQUIPE_OcorrenciaVeiculoProfissional.OcorrenciaID = Ocorrencia.OcorrenciaID")
                    comandoDet.AppendLine("    INNER JOIN Veiculos")
                    comandoDet.AppendLine("        ON Veiculos.VeiculoID = FORMEQUIPE_OcorrenciaVeiculoProfissional.VeiculoID")
                    comandoDet.AppendLine("WHERE(ocorrencia.OcorrenciaID = @ocorrenciaId)")
                    comandoDet.AppendLine("    AND (Ocorrencia.OcorrenciaFinalDT IS NULL)")
                    comandoDet.AppendLine("    AND (Veiculos.Status not in ('L'))")
                    ' The subquery finds the vehicle's most recent open occurrence. The outer
                    ' WHERE keeps a row only if that occurrence is this one.
                    comandoDet.AppendLine("    AND (Ocorrencia.OcorrenciaID = (")
                    comandoDet.AppendLine("        SELECT TOP 1")
                    comandoDet.AppendLine("            Ocorrencia.OcorrenciaID AS OcorrenciaID")
                    comandoDet.AppendLine("        FROM ocorrencia")
                    comandoDet.AppendLine("            INNER JOIN FORMEQUIPE_OcorrenciaVeiculoProfissional")
                    comandoDet.AppendLine("            ON FORMEQUIPE_OcorrenciaVeiculoProfissional.OcorrenciaID = Ocorrencia.OcorrenciaID")
                    comandoDet.AppendLine("            INNER JOIN Veiculos")
                    comandoDet.AppendLine("            ON Veiculos.VeiculoID = FORMEQUIPE_OcorrenciaVeiculoProfissional.VeiculoID")
                    comandoDet.AppendLine("        WHERE(Veiculos.VeiculoID = @veiculoId)")
                    comandoDet.AppendLine("            AND (Ocorrencia.OcorrenciaFinalDT IS NULL)")
                    comandoDet.AppendLine("            AND (Veiculos.Status not in ('L'))")
                    comandoDet.AppendLine("        ORDER BY Ocorrencia.DtHr DESC")
                    comandoDet.AppendLine("        ))")
                    comandoDet.AppendLine("ORDER BY Ocorrencia.DtHr DESC")

                    Dim cmmDet As New SqlClient.SqlCommand(comandoDet.ToString, cnn)
                    cmmDet.CommandType = CommandType.Text

                    cmmDet.Parameters.Add("@ocorrenciaId", SqlDbType.VarChar).Value = OcorrenciaId
                    ' Column 0 of the outer query is VeiculoID.
                    cmmDet.Parameters.Add("@veiculoId", SqlDbType.Int).Value = Convert.ToInt32(linha(0))

                    ' The Using block closes each inner reader before the next pass runs another
                    ' command on the same connection.
                    Using readerDet As SqlClient.SqlDataReader = cmmDet.ExecuteReader()
                        If readerDet.HasRows Then
                            ' Stops at the first vehicle that qualifies. The Finally block still
                            ' closes the connection.
                            Return True
                        End If
                    End Using
                Next
                Return False
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns ID, formatted phone, nickname (OcorrenciaApelido) and DtHr for one occurrence, with
    ''' the ID sent as text. When nothing matches, Load is skipped and the returned table has
    ''' neither rows nor columns.
    ''' </summary>
    Friend Shared Function OcoDadosBasicos(ByVal ocorrenciaId As String) As DataTable
        Dim Sql As New StringBuilder
        Sql.AppendLine("SELECT")
        Sql.AppendLine("    Ocorrencia.OcorrenciaID,")
        Sql.AppendLine("    + '(' + Ocorrencia.telefoneDDD + ') ' + Ocorrencia.telefoneNM AS Telefone,")
        Sql.AppendLine("    ocorrencia.OcorrenciaApelido,")
        Sql.AppendLine("    ocorrencia.DtHr")
        Sql.AppendLine("FROM ocorrencia")
        Sql.AppendLine("WHERE Ocorrencia.OcorrenciaID = @ocorrenciaId")

        Dim cnn = Conexao.AbreConexao

        Dim cmm As New SqlClient.SqlCommand(Sql.ToString, cnn)

        cmm.CommandType = CommandType.Text
        cmm.Parameters.Add("@ocorrenciaId", SqlDbType.VarChar).Value = ocorrenciaId

        Dim dtResultado As New DataTable
        Dim reader As SqlClient.SqlDataReader
        Try
            reader = cmm.ExecuteReader()
            If reader.HasRows Then
                dtResultado.Load(reader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
        End Try

        Return dtResultado
    End Function

    ''' <summary>
    ''' Lists the vehicles of an open occurrence that are not in status 'L', with VeiculoSEQ and
    ''' VeiculoDS. The result is empty when the occurrence is already finalized. Every row carries
    ''' the same DtHr, so the ORDER BY does not set the order of the vehicles.
    ''' </summary>
    Friend Shared Function SelecionaVeiculosOcorrencia(ByVal ocorrenciaId As String) As DataTable
        Dim sqlComando As New SqlDataAdapter
        Dim Sql As New StringBuilder

        Sql.AppendLine("SELECT DISTINCT")
        Sql.AppendLine("Ocorrencia.OcorrenciaID AS OcorrenciaID, ")
        Sql.AppendLine("Ocorrencia.OcorrenciaApelido, ")
        Sql.AppendLine("Ocorrencia.Expirado,")
        Sql.AppendLine("Ocorrencia.DTHR, ")
        Sql.AppendLine("+ '(' + Ocorrencia.telefoneDDD + ') ' + Ocorrencia.telefoneNM AS Telefone,")
        Sql.AppendLine("Veiculos.VeiculoID,")
        Sql.AppendLine("FORMEQUIPE_OcorrenciaVeiculoProfissional.VeiculoSEQ,")
        Sql.AppendLine("Veiculos.VeiculoDS")
        Sql.AppendLine("FROM ocorrencia")
        Sql.AppendLine("INNER JOIN FORMEQUIPE_OcorrenciaVeiculoProfissional")
        Sql.AppendLine("ON FORMEQUIPE_OcorrenciaVeiculoProfissional.OcorrenciaID = Ocorrencia.OcorrenciaID")
        Sql.AppendLine("INNER JOIN Veiculos")
        Sql.AppendLine("ON Veiculos.VeiculoID = FORMEQUIPE_OcorrenciaVeiculoProfissional.VeiculoID")
        Sql.AppendLine("WHERE(ocorrencia.OcorrenciaID = @ocorrenciaId)")
        Sql.AppendLine("AND (Ocorrencia.OcorrenciaFinalDT IS NULL)")
        Sql.AppendLine("AND (Veiculos.Status not in ('L'))")
        Sql.AppendLine("ORDER BY Ocorrencia.DtHr DESC")

        Dim cnn = Conexao.AbreConexao

        Dim cmm As New SqlClient.SqlCommand(Sql.ToString, cnn)

        cmm.CommandType = CommandType.Text
        ' A non-numeric ocorrenciaId makes Convert.ToInt64 throw before the connection is used.
        cmm.Parameters.Add("@ocorrenciaId", SqlDbType.BigInt).Value = Convert.ToInt64(ocorrenciaId)

        Dim dtResultado As New DataTable
        Try
            sqlComando.SelectCommand = cmm
            sqlComando.Fill(dtResultado)
            Return dtResultado
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            sqlComando.Dispose()
            cnn.Dispose()
        End Try

    End Function

End Class
