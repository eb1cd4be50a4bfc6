Imports System.Data.Common
Imports System.Text

''' <summary>
''' Groups shared query helpers for occurrences, their positions, requesters and operators. The
''' query methods create a command from Acesso_Dados, bind values through AdicionaParametro and
''' return the DataTable from Acesso_Dados.ExecuteReader. ExpiraOcorrencia and IsOcorrenciaExpirada
''' instead open their own SqlClient connection through Conexao.AbreConexao.
''' </summary>
Public Class ocorrencia_controle
    ''' <summary>
    ''' Obtém o tipo de profissional do operador
    ''' </summary>
    ''' <param name="UsuarioID"></param>
    Public Shared Function controle_VerificaTPProf(ByVal UsuarioID As String) As DataTable
        Dim strsql As String
        Dim objCommand As DbCommand

        objCommand = Acesso_Dados.CreateCommand

        ' (nolock) is a SQL Server table hint that reads without taking shared locks, so rows from
        ' uncommitted transactions can show up in the result.
        strsql = "SELECT ProfisionalTP FROM OperadoresDados (nolock) WHERE OperadorID = @UsuarioID"

        objCommand.CommandText = strsql
        AdicionaParametro(objCommand, "@UsuarioID", UsuarioID)

        ' The ProfisionalTP column returned here is the kind of value that controle_CaixaEntrada
        ' and controle_Espera switch on, and those two only build a query for MEDICO or TARM.
        controle_VerificaTPProf = Acesso_Dados.ExecuteReader(objCommand)
    End Function

    ''' <summary>
    ''' Lists the open occurrences in the operator's inbox, with one query text per profession type,
    ''' ordered by the risk table's SEQ. The LEFT JOIN keeps occurrences with no risk match; for
    ''' those RISCOABREV becomes '--', and a null RISCOCOD becomes '0'.
    ''' </summary>
    Public Shared Function controle_CaixaEntrada(ByVal ProfissionalTP As String, ByVal UsuarioID As String) As DataTable

        Dim strsql As String
        Dim objCommand As DbCommand

        objCommand = Acesso_Dados.CreateCommand

        ' AND binds tighter than OR. Inside the outer parentheses a row therefore qualifies when
        ' its position is open (DestinoDTHR null) and either goes to this user, or goes to
        ' operator 93 with this user as origin. The Expirado filter outside the parentheses
        ' applies to both cases.
        If ProfissionalTP = "MEDICO" Then
            strsql = "SELECT DISTINCT Ocorrencia.OcorrenciaID, CLASSIFICACAO_RISCO.SEQ, ISNULL(CLASSIFICACAO_RISCO.RISCOABREV, '--') AS RISCOABREV, " _
                   & "ISNULL(Ocorrencia.RISCOCOD, '0') AS RISCOCOD, Solicitante.TelefoneNM AS Telefone, Ocorrencia.OcorrenciaApelido, " _
                   & "CLASSIFICACAO_RISCO.RISCOCOR, Ocorrencia.Regulado " _
                   & " FROM Ocorrencia (nolock) " _
                   & "INNER JOIN PosicaoOcorrencias (nolock) ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID " _
                   & "INNER JOIN Solicitante (nolock) ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID " _
                   & "LEFT OUTER JOIN CLASSIFICACAO_RISCO ON Ocorrencia.RISCOCOD = CLASSIFICACAO_RISCO.RISCOCOD " _
                   & "WHERE Ocorrencia.Expirado NOT IN (1) AND ((PosicaoOcorrencias.DestinoDTHR IS NULL) " _
                   & "AND (PosicaoOcorrencias.OperadorDestino = @UsuarioID) " _
            & "OR (PosicaoOcorrencias.DestinoDTHR IS NULL)" _
            & " AND (PosicaoOcorrencias.OperadorDestino = 93) AND (PosicaoOcorrencias.OperadorOrigem = @UsuarioID)) " _
            & " ORDER BY CLASSIFICACAO_RISCO.SEQ"

        ElseIf ProfissionalTP = "TARM" Then
            ' A TARM operator only sees open positions addressed to itself; the operator-93 case
            ' of the MEDICO query is not included.
            strsql = "SELECT DISTINCT Ocorrencia.OcorrenciaID, CLASSIFICACAO_RISCO.SEQ, ISNULL(CLASSIFICACAO_RISCO.RISCOABREV, '--') AS RISCOABREV, " _
                   & "ISNULL(Ocorrencia.RISCOCOD, '0') AS RISCOCOD, Solicitante.TelefoneNM AS Telefone, Ocorrencia.OcorrenciaApelido, CLASSIFICACAO_RISCO.RISCOCOR, " _
                   & " Ocorrencia.Regulado FROM Ocorrencia (nolock) " _
                   & "INNER JOIN PosicaoOcorrencias (nolock) ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID INNER JOIN " _
                   & " Solicitante (nolock) ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID LEFT OUTER JOIN CLASSIFICACAO_RISCO ON " _
                   & "Ocorrencia.RISCOCOD = CLASSIFICACAO_RISCO.RISCOCOD WHERE (PosicaoOcorrencias.DestinoDTHR IS NULL) " _
                   & "AND Ocorrencia.Expirado NOT IN (1)" _
                   & " AND (PosicaoOcorrencias.OperadorDestino = @UsuarioID) " _
                   & " ORDER BY CLASSIFICACAO_RISCO.SEQ"

        End If

        ' Call only with MEDICO or TARM: any other value leaves strsql Nothing, so the command
        ' gets no query text.
        objCommand.CommandText = strsql
        AdicionaParametro(objCommand, "@UsuarioID", UsuarioID)

        controle_CaixaEntrada = Acesso_Dados.ExecuteReader(objCommand)


    End Function
    ''' <summary>
    ''' Lista as ocorrências em aberto com outros operadores
    ''' </summary>
    ''' <param name="UsuarioID"></param>
    Public Shared Function controle_PosicoesLivres(ByVal UsuarioID As String) As DataTable

        Dim strsql As String
        Dim objCommand As DbCommand

        objCommand = Acesso_Dados.CreateCommand

        ' Selects open positions held by anyone except this user and operator 93, skipping
        ' requesters with an empty phone. Unlike the inbox and waiting queries, it applies no
        ' Expirado filter and no nolock hints.
        strsql = "SELECT DISTINCT Ocorrencia.OcorrenciaID, CLASSIFICACAO_RISCO.SEQ ,CLASSIFICACAO_RISCO.RISCOABREV ," _
                & " OCORRENCIA.RISCOCOD, Solicitante.TelefoneNM as Telefone, Ocorrencia.OcorrenciaApelido FROM (Ocorrencia INNER JOIN" _
                & " PosicaoOcorrencias ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID) INNER JOIN " _
                & "Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID  LEFT OUTER JOIN CLASSIFICACAO_RISCO ON" _
                & " Ocorrencia.RISCOCOD = CLASSIFICACAO_RISCO.RISCOCOD WHERE PosicaoOcorrencias.DestinoDTHR is null " _
                & " AND PosicaoOcorrencias.OperadorDestino <>@UsuarioID and PosicaoOcorrencias.OperadorDestino <> 93 " _
                & " and Solicitante.TelefoneNM <> '' ORDER BY CLASSIFICACAO_RISCO.SEQ"

        objCommand.CommandText = strsql
        AdicionaParametro(objCommand, "@UsuarioID", UsuarioID)

        controle_PosicoesLivres = Acesso_Dados.ExecuteReader(objCommand)


    End Function
    ''' <summary>
    ''' Obtém o último operador de destino da ocorrência
    ''' </summary>
    ''' <param name="OcorrenciaID"></param>
    Public Shared Function controle_OperadorDestino(ByVal OcorrenciaID As String) As DataTable

        Dim strsql As String
        Dim objCommand As DbCommand

        objCommand = Acesso_Dados.CreateCommand

        ' TOP 1 after ORDER BY ORIGEMDTHR DESC keeps only the position row with the latest origin
        ' time, so the result has at most one row: the latest destination operator and its
        ' nickname. The INNER JOIN drops positions whose destination has no OperadoresDados row.
        strsql = "SELECT DISTINCT TOP 1 OPERADORDESTINO, OPERADORAPELIDO, ORIGEMDTHR " & _
                 " FROM POSICAOOCORRENCIAS INNER JOIN OPERADORESDADOS ON " &
                 "POSICAOOCORRENCIAS.OPERADORDESTINO=OPERADORESDADOS.OPERADORID WHERE OCORRENCIAID=" &
                 "@OcorrenciaID ORDER BY ORIGEMDTHR DESC"

        objCommand.CommandText = strsql
        AdicionaParametro(objCommand, "@OcorrenciaID", OcorrenciaID)

        controle_OperadorDestino = Acesso_Dados.ExecuteReader(objCommand)

    End Function
    ''' <summary>
    ''' Seleciona os operadores logados conforme o filtro informado.
    ''' </summary>
    ''' <param name="strsql_Operador"></param>
    Public Shared Function controle_SelecionaOperadorDados(ByVal strsql_Operador As String) As DataTable

        Dim strsql As String
        Dim objCommand As DbCommand

        objCommand = Acesso_Dados.CreateCommand

        ' strsql_Operador is inserted verbatim after "and", with no parameters bound, so it must
        ' be a complete SQL predicate. Only operators with Logado = 1 are returned.
        strsql = "Select OperadorApelido, Operador_Ramal from OperadoresDados Where Logado = 1 and " & strsql_Operador & "  order by OperadorID"

        objCommand.CommandText = strsql

        controle_SelecionaOperadorDados = Acesso_Dados.ExecuteReader(objCommand)

    End Function

    ''' <summary>
    ''' Lists open occurrences currently with other operators, filtered by what the viewer's
    ''' profession may see. OPERADORAPELIDO shows the origin operator's nickname when the
    ''' destination is 93, and the destination operator's nickname otherwise. As in
    ''' controle_CaixaEntrada, only MEDICO and TARM produce query text.
    ''' </summary>
    Public Shared Function controle_Espera(ByVal ProfissionalTP As String, ByVal UsuarioID As String) As DataTable

        Dim strsql As String
        Dim objCommand As DbCommand

        objCommand = Acesso_Dados.CreateCommand

        If ProfissionalTP = "MEDICO" Then

            ' For MEDICO, a row must be open and must not be addressed to this user. It must also
            ' not be a position this user sent to 93, must not be addressed to a TARM operator,
            ' must not be sent by a TARM operator to 93, and must not be expired. The INNER JOIN
            ' on OperadoresDados also drops destinations that have no operator row.
            strsql = "SELECT DISTINCT Ocorrencia.OcorrenciaID, RISCOCOR, Ocorrencia.RISCOCOD, CLASSIFICACAO_RISCO.RISCOABREV, CLASSIFICACAO_RISCO.SEQ, " _
                   & " Solicitante.TelefoneNM as Telefone, Ocorrencia.OcorrenciaApelido, " _
                   & "'OPERADORAPELIDO' = case when POSICAOOCORRENCIAS.OPERADORDESTINO = 93 then " _
                   & "(select top 1 operadorapelido from operadoresdados where operadorid = POSICAOOCORRENCIAS.OPERADORorigem) else " _
                   & "(select top 1 operadorapelido from operadoresdados where operadorid = POSICAOOCORRENCIAS.OPERADORDESTINo) end,  " _
                   & "OperadoresDados.ProfisionalTP, Ocorrencia.Regulado FROM Ocorrencia INNER JOIN " _
                   & " PosicaoOcorrencias ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID " _
                   & "INNER JOIN Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID INNER JOIN OperadoresDados ON " _
                   & "PosicaoOcorrencias.OperadorDestino = OperadoresDados.OperadorID LEFT OUTER JOIN CLASSIFICACAO_RISCO " _
                   & "ON Ocorrencia.RISCOCOD = CLASSIFICACAO_RISCO.RISCOCOD  WHERE PosicaoOcorrencias.DestinoDTHR is null " _
                   & "and PosicaoOcorrencias.OperadorDestino <> @UsuarioID  and not (PosicaoOcorrencias.Operadororigem = @UsuarioID and PosicaoOcorrencias.OperadorDestino = 93) " _
                   & "and POSICAOOCORRENCIAS.OPERADORDESTINO not IN (SELECT OPERADORID FROM OPERADORESDADOS " _
                   & "WHERE PROFISIONALTP = 'TARM')  and not (POSICAOOCORRENCIAS.OPERADORORIGEM IN (SELECT OPERADORID FROM OPERADORESDADOS " _
                   & "WHERE PROFISIONALTP = 'TARM') AND POSICAOOCORRENCIAS.OPERADORDESTINO = 93) AND Ocorrencia.Expirado NOT IN (1) ORDER BY CLASSIFICACAO_RISCO.SEQ"

        ElseIf ProfissionalTP = "TARM" Then

            ' For TARM, a row must be open and not addressed to this user. It must also be
            ' addressed to 93, sent by a TARM operator, or sent from 93, and neither end may be a
            ' MEDICO operator. Example: a position from a TARM operator to 93 passes, while one
            ' from a TARM operator to a doctor is rejected by the MEDICO exclusion.
            strsql = "SELECT DISTINCT Ocorrencia.OcorrenciaID, RISCOCOR, Ocorrencia.RISCOCOD, CLASSIFICACAO_RISCO.RISCOABREV, CLASSIFICACAO_RISCO.SEQ, " _
                   & "Solicitante.TelefoneNM as Telefone, Ocorrencia.OcorrenciaApelido, " _
                   & "'OPERADORAPELIDO' = case when POSICAOOCORRENCIAS.OPERADORDESTINO = 93 then " _
                   & "(select top 1 operadorapelido from operadoresdados where operadorid = POSICAOOCORRENCIAS.OPERADORorigem) else " _
                   & "(select top 1 operadorapelido from operadoresdados where operadorid = POSICAOOCORRENCIAS.OPERADORDESTINo) end, OperadoresDados.ProfisionalTP, " _
                   & " Ocorrencia.Regulado FROM  Ocorrencia INNER JOIN  PosicaoOcorrencias ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID " _
                   & "INNER JOIN Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID INNER JOIN OperadoresDados ON " _
                   & "PosicaoOcorrencias.OperadorDestino = OperadoresDados.OperadorID LEFT OUTER JOIN CLASSIFICACAO_RISCO " _
                   & "ON Ocorrencia.RISCOCOD = CLASSIFICACAO_RISCO.RISCOCOD  WHERE PosicaoOcorrencias.DestinoDTHR is null " _
                   & " AND POSICAOOCORRENCIAS.OPERADORDESTINO <> @UsuarioID AND ((POSICAOOCORRENCIAS.OPERADORDESTINO = '93' or POSICAOOCORRENCIAS.OPERADORORIGEM " _
                   & "IN (SELECT OPERADORID FROM OPERADORESDADOS WHERE PROFISIONALTP = 'TARM')) OR POSICAOOCORRENCIAS.OPERADORORIGEM = '93') " _
                   & "AND POSICAOOCORRENCIAS.OPERADORDESTINO NOT IN (SELECT OPERADORID FROM OPERADORESDADOS " _
                   & "WHERE PROFISIONALTP = 'MEDICO') AND POSICAOOCORRENCIAS.OPERADORORIGEM NOT IN (SELECT OPERADORID FROM OPERADORESDADOS " _
                   & "WHERE PROFISIONALTP = 'MEDICO') AND Ocorrencia.Expirado NOT IN (1) ORDER BY CLASSIFICACAO_RISCO.SEQ "
        End If
        objCommand.CommandText = strsql
        AdicionaParametro(objCommand, "@UsuarioID", UsuarioID)

        controle_Espera = Acesso_Dados.ExecuteReader(objCommand)

    End Function
    ''' <summary>
    ''' Busca os veículos vinculados à ocorrência
    ''' </summary>
    ''' <param name="OcorrenciaID"></param>
    Public Shared Function controle_busca_veiculo(ByVal OcorrenciaID As String) As DataTable

        Dim strsql As String
        Dim objCommand As DbCommand
        objCommand = Acesso_Dados.CreateCommand

        ' Only crew rows with a null status count. There is no DISTINCT, so a vehicle linked in
        ' several such rows is returned once per row.
        strsql = "Select VeiculoDS from FORMEQUIPE_OcorrenciaVeiculoProfissional tocoEquip (nolock)" &
                 " inner join veiculos tveic (nolock) on tocoequip.veiculoID = tveic.VeiculoID " &
                 "where OcorrenciaID=@OcorrenciaID and tocoEquip.status is null"

        objCommand.CommandText = strsql
        AdicionaParametro(objCommand, "@OcorrenciaID", OcorrenciaID)

        controle_busca_veiculo = Acesso_Dados.ExecuteReader(objCommand)

    End Function
    ''' <summary>
    ''' Busca status de Solicitacao
    ''' </summary>
    ''' <param name="OcorrenciaID"></param>
    Public Shared Function controle_busca_status_solic(ByVal OcorrenciaID As String) As String
        Dim strsql As String
        Dim objCommand As DbCommand
        Dim dt_local As DataTable

        ' Result codes: '-' when no request has statusEnvio 0 or 1; 'S-' plus veiculoTP when the
        ' first row has status 0. For status 1 the result is 'E-' or 'A-' plus the vehicle name,
        ' or 'LIB' when no active crew vehicle is found.
        Dim bkStatus As String = "-"

        objCommand = Acesso_Dados.CreateCommand

        strsql = "Select solicitacaoID,veiculoTP,statusEnvio from FORMEQUIPE_SolicitacaoVeiculo tSolic (nolock)" & _
            " where OcorrenciaID=@OcorrenciaID and statusEnvio in (0,1)"

        objCommand.CommandText = strsql
        AdicionaParametro(objCommand, "@OcorrenciaID", OcorrenciaID)

        dt_local = Acesso_Dados.ExecuteReader(objCommand)

        ' Only the first row is inspected, and the query has no ORDER BY, so with several open
        ' requests the database decides which one sets the status.
        If dt_local.Rows.Count > 0 Then
            If dt_local.Rows(0).Item("statusEnvio").ToString = "0" Then
                bkStatus = "S-" & dt_local.Rows(0).Item("veiculoTP").ToString
                dt_local.Clear()
            ElseIf dt_local.Rows(0).Item("statusEnvio").ToString = "1" Then
                dt_local.Clear()
                ' The same command object is reused, so the @OcorrenciaID bound above also applies
                ' to this second query.
                objCommand.CommandText = "Select distinct tveic.VeiculoDS, tmov.EnvioEquipeDT, tmov.SaidaBaseDT from FORMEQUIPE_OcorrenciaVeiculoProfissional tocoEquip (nolock)" & _
                 " inner join veiculos tveic (nolock) on tocoequip.veiculoID = tveic.VeiculoID" & _
                 " inner join ocorrenciamovimentacao tmov (nolock) on tmov.ocorrenciaID = tocoEquip.ocorrenciaID" & _
                 " where  tocoEquip.OcorrenciaID=@OcorrenciaID and tocoEquip.status is null"

                dt_local = Acesso_Dados.ExecuteReader(objCommand)

                If dt_local.Rows.Count > 0 Then
                    ' Movements are joined on the occurrence alone, so SaidaBaseDT comes from
                    ' whichever joined row is first. A null value yields 'E-' plus VeiculoDS; any
                    ' value yields 'A-' plus VeiculoDS.
                    If IsDBNull(dt_local.Rows(0).Item("SaidaBaseDT")) Then
                        bkStatus = "E-" & dt_local.Rows(0).Item("VeiculoDS").ToString
                    Else
                        bkStatus = "A-" & dt_local.Rows(0).Item("VeiculoDS").ToString
                    End If
                Else
                    ' Status 1 with no crew vehicle whose status is null yields LIB.
                    bkStatus = "LIB"
                End If
                dt_local.Clear()
            End If
        Else
            bkStatus = "-"
        End If


        Return bkStatus
    End Function

    ''' <summary>
    ''' Sets Expirado = 1 on each occurrence whose Expirado is 0, whose OcorrenciaFinalDT is null
    ''' and whose DTHR is more than 48 hours before now. Rows with any other Expirado value,
    ''' including null, are left unchanged.
    ''' </summary>
    Public Shared Sub ExpiraOcorrencia()
        ' Formatting Now to whole seconds and converting it back drops the fraction of a second.
        ' The cutoff is then 48 hours earlier, and the comparison is strict, so an occurrence
        ' stamped exactly at the cutoff is not expired.
        Dim Agora As Date = Format(Now, "yyyy/MM/dd HH:mm:ss")
        Dim DataExpirar As Date = Agora.AddHours(-48)

        Dim Conn As SqlClient.SqlConnection

        Dim sqlStr As New StringBuilder
        sqlStr.AppendLine(" UPDATE Ocorrencia SET Expirado = 1 ")
        sqlStr.AppendLine(" WHERE Expirado IN (0) ")
        sqlStr.AppendLine(" AND DTHR < @DtExpirar ")
        sqlStr.AppendLine(" AND OcorrenciaFinalDT IS NULL ")

        Conn = Conexao.AbreConexao

        Dim cmd As New SqlClient.SqlCommand(sqlStr.ToString, Conn)
        cmd.CommandType = CommandType.Text

        ' The cutoff is sent as a typed DateTime parameter, so no date text is placed in the SQL
        ' string.
        cmd.Parameters.Add("@DtExpirar", SqlDbType.DateTime).Value = DataExpirar

        ' Finally closes and disposes the connection whether the update succeeds or throws; any
        ' exception is passed on to the caller.
        Try
            cmd.ExecuteReader()
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Verifica se há ocorrência que entrou em expirado (48:00 Hr)
    ''' </summary>
    Public Shared Function IsOcorrenciaExpirada() As Boolean
        Dim Agora As Date = Format(Now, "yyyy/MM/dd HH:mm:ss")
        Dim DataExpirar As Date = Agora.AddHours(-48)
        Dim retorno As Boolean
        Dim Conn As SqlClient.SqlConnection

        Dim sqlStr As New StringBuilder
        ' Uses the same three conditions as the UPDATE in ExpiraOcorrencia, so True means that
        ' update would change at least one row at this cutoff. Each of the two methods computes
        ' its own cutoff from Now.
        sqlStr.AppendLine("SELECT OcorrenciaID")
        sqlStr.AppendLine("FROM Ocorrencia")
        sqlStr.AppendLine("WHERE (Expirado IN (0)) AND (DtHr < @DtExpirar) AND (OcorrenciaFinalDT IS NULL)")

        Conn = Conexao.AbreConexao

        Dim cmd As New SqlClient.SqlCommand(sqlStr.ToString, Conn)
        cmd.CommandType = CommandType.Text

        cmd.Parameters.Add("@DtExpirar", SqlDbType.DateTime).Value = DataExpirar

        Try
            ' Only HasRows is checked, before Finally closes the connection; no row values are
            ' read.
            If cmd.ExecuteReader().HasRows Then
                retorno = True
            Else
                retorno = False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try
        Return retorno
    End Function

    ''' <summary>
    ''' Adiciona um parâmetro ao comando
    ''' </summary>
    Friend Shared Sub AdicionaParametro(ByVal objCommand As DbCommand, ByVal nome As String, ByVal valor As Object)
        ' Nothing is replaced with DBNull.Value so the parameter carries a database NULL. The
        ' method is Friend so that pesquisa can bind its values the same way.
        Dim objParametro As DbParameter = objCommand.CreateParameter
        objParametro.ParameterName = nome
        If valor Is Nothing Then
            objParametro.Value = DBNull.Value
        Else
            objParametro.Value = valor
        End If
        objCommand.Parameters.Add(objParametro)
    End Sub

End Class

''' <summary>
''' Search helpers for the operator list and for occurrence lookup, using the same Acesso_Dados
''' command pattern and ocorrencia_controle.AdicionaParametro for binding.
''' </summary>
Public Class pesquisa
    Public Shared Function pesq_lista_operador() As DataTable
        Dim objCommand As DbCommand

        Dim strsql As String

        objCommand = Acesso_Dados.CreateCommand

        ' Returns all operators except IDs 91, 92, 93, 94 and 99, sorted by name.
        strsql = "Select OperadorNM, OperadorID from OperadoresDados Where OperadorID <> 91 and OperadorID <> 92 and OperadorID <> 93 and OperadorID" & _
                " <> 94 and OperadorID <> 99 order by OperadorNM"

        objCommand.CommandText = strsql

        pesq_lista_operador = Acesso_Dados.ExecuteReader(objCommand)
    End Function

    ''' <summary>
    ''' Searches occurrences whose DtHr falls in a date range, optionally narrowed by phone, by
    ''' operator and by the last four characters of OcorrenciaID. One of four query texts is chosen
    ''' depending on which filters are filled.
    ''' </summary>
    Public Shared Function pesq_resultado_pesquisa(ByVal strTelefoneDDD As String, ByVal strTelefoneNM As String, ByVal operadorID As String, _
                                                   ByVal dataInicial As String, ByVal dataFinal As String, ByVal str_NM_Oco As String) As DataTable
        Dim objCommand As DbCommand

        Dim strsql As String

        objCommand = Acesso_Dados.CreateCommand

        ' Appending the times turns each date into a bound covering the whole day. For example,
        ' passing the same date twice spans 00:00:00 to 23:59:59 of that day.
        dataInicial = dataInicial & " 00:00:00"
        dataFinal = dataFinal & " 23:59:59"
        Dim op_NM_Oco As String

        ' @NM_Oco is bound only when a value is given. The clause compares the rightmost four
        ' characters of OcorrenciaID, so '0123' matches any ID ending in 0123.
        If str_NM_Oco <> "" Then
            op_NM_Oco = " and Right(Ocorrencia.OcorrenciaID,4) = @NM_Oco"
            ocorrencia_controle.AdicionaParametro(objCommand, "@NM_Oco", str_NM_Oco)
        Else
            op_NM_Oco = ""
        End If
        ' Branch choice: both phone parts non-blank after Trim with an operator other than '0'
        ' filters by phone and operator; both phone parts with operator '0' filters by phone only.
        ' A blank phone part with an operator filters by operator only, and anything else filters
        ' by dates alone. Example: DDD filled, number blank and operator '5' takes the third
        ' branch and ignores the DDD.
        If Trim(strTelefoneDDD) <> "" And Trim(strTelefoneNM) <> "" And operadorID <> "0" Then

            ' The operator filter matches any PosicaoOcorrencias row routed to that operator,
            ' whether open or closed. DISTINCT collapses the duplicate rows produced by the
            ' position and requester joins.
            strsql = "SELECT DISTINCT Ocorrencia.OcorrenciaID AS OcorrenciaID,CLASSIFICACAO_RISCO.riscocor,Ocorrencia.OcorrenciaApelido, " & _
                "Ocorrencia.DTHR, Ocorrencia.telefoneDDD, Ocorrencia.telefoneNM " & _
                "FROM (Ocorrencia INNER JOIN Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID) " & _
                "INNER JOIN PosicaoOcorrencias ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID  " & _
                "INNER JOIN CLASSIFICACAO_RISCO (nolock) on CLASSIFICACAO_RISCO.riscocod = Ocorrencia.riscocod " & _
                "WHERE (((Ocorrencia.DtHr) >= @DataInicial) and ((Ocorrencia.DtHr) <= " & _
                "@DataFinal) AND ((Ocorrencia.TelefoneDDD)=@TelefoneDDD) AND " & _
                "((Ocorrencia.TelefoneNM)=@TelefoneNM) AND " & _
                "((PosicaoOcorrencias.OperadorDestino)=@OperadorID)) " & op_NM_Oco

        ElseIf Trim(strTelefoneDDD) <> "" And Trim(strTelefoneNM) <> "" And operadorID = "0" Then
            strsql = "SELECT DISTINCT Ocorrencia.OcorrenciaID AS OcorrenciaID,CLASSIFICACAO_RISCO.riscocor,Ocorrencia.OcorrenciaApelido, " & _
               "Ocorrencia.DTHR, Ocorrencia.telefoneDDD, Ocorrencia.telefoneNM " & _
               "FROM Ocorrencia INNER JOIN Solicitante ON " & _
               "Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID " & _
               "INNER JOIN CLASSIFICACAO_RISCO (nolock) on CLASSIFICACAO_RISCO.riscocod = Ocorrencia.riscocod " & _
               "WHERE ( ((Ocorrencia.DtHr) >= @DataInicial) and ((Ocorrencia.DtHr) <= @DataFinal) AND " & _
               "((ocorrencia.TelefoneDDD)=@TelefoneDDD) AND " & _
               "((Ocorrencia.TelefoneNM)=@TelefoneNM)) " & op_NM_Oco

        ElseIf (Trim(strTelefoneDDD) = "" Or Trim(strTelefoneNM) = "") And operadorID <> "0" Then

            strsql = "SELECT DISTINCT Ocorrencia.OcorrenciaID AS OcorrenciaID,CLASSIFICACAO_RISCO.riscocor,Ocorrencia.OcorrenciaApelido, " & _
                "Ocorrencia.DTHR, Ocorrencia.telefoneDDD, Ocorrencia.telefoneNM " & _
                "FROM (Ocorrencia INNER JOIN Solicitante ON Ocorrencia.OcorrenciaID" & _
                " = Solicitante.OcorrenciaID) " & _
                "INNER JOIN PosicaoOcorrencias ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID  " & _
                "INNER JOIN CLASSIFICACAO_RISCO (nolock) on CLASSIFICACAO_RISCO.riscocod = Ocorrencia.riscocod " & _
                "WHERE ( ((Ocorrencia.DtHr) >= @DataInicial) and ((Ocorrencia.DtHr) <= " & _
                "@DataFinal) AND ((PosicaoOcorrencias.OperadorDestino)=@OperadorID)) " & op_NM_Oco
        Else
            ' Every branch inner-joins CLASSIFICACAO_RISCO, so occurrences whose riscocod has no
            ' risk row never appear, unlike the LEFT JOIN in ocorrencia_controle. There is no
            ' ORDER BY, so the row order is left to the database.
            strsql = "SELECT DISTINCT Ocorrencia.OcorrenciaID AS OcorrenciaID,CLASSIFICACAO_RISCO.riscocor,Ocorrencia.OcorrenciaApelido, Ocorrencia.DTHR, Ocorrencia.telefoneDDD, Ocorrencia.telefoneNM " & _
                "FROM Ocorrencia INNER JOIN " & _
                "Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID  " & _
                "INNER JOIN CLASSIFICACAO_RISCO (nolock) on CLASSIFICACAO_RISCO.riscocod = Ocorrencia.riscocod " & _
                "WHERE ( ((Ocorrencia.DtHr) >= @DataInicial) and ((Ocorrencia.DtHr) <= @DataFinal))" & op_NM_Oco
        End If

        objCommand.CommandText = strsql
        ' All five parameters are added whichever branch was taken, so those the chosen text does
        ' not reference are still sent, unused.
        ocorrencia_controle.AdicionaParametro(objCommand, "@DataInicial", dataInicial)
        ocorrencia_controle.AdicionaParametro(objCommand, "@DataFinal", dataFinal)
        ocorrencia_controle.AdicionaParametro(objCommand, "@TelefoneDDD", strTelefoneDDD)
        ocorrencia_controle.AdicionaParametro(objCommand, "@TelefoneNM", strTelefoneNM)
        ocorrencia_controle.AdicionaParametro(objCommand, "@OperadorID", operadorID)

        pesq_resultado_pesquisa = Acesso_Dados.ExecuteReader(objCommand)
    End Function
End Class
