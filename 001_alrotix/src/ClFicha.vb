Imports System.Data

''' <summary>
''' Each public function builds one parameterized SELECT on a command from
''' Acesso_Dados.CreateCommand, binds its inputs through AdicionaParametro and returns whatever
''' Acesso_Dados.ExecuteReader gives back as a DataTable. No instance state is kept, so the
''' functions can be called in any order.
''' </summary>
Public Class ClFicha

    ''' <summary>
    ''' Creates the parameter through the command itself so it belongs to the command's provider.
    ''' The name must be written exactly as the placeholder in CommandText, and the value goes in as
    ''' Object, leaving its database type to the provider.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal cmd As Common.DbCommand, ByVal nome As String, ByVal valor As Object)
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nome
        parametro.Value = valor
        cmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' Returns the header data of one occurrence, with its codes turned into descriptions.
    ''' </summary>
    Public Function DadosOcorrencia(ByVal ocorrenciaID As String) As DataTable

        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand

        ' Every join is LEFT OUTER, so the occurrence row comes back even when a code has no
        ' match, and that description is then null. Solicitante is joined on OcorrenciaID, so an
        ' occurrence with two requesters yields two rows. Phone is built with +, e.g. DDD '11' and
        ' number '5555' give '(11) 5555'. Under SQL Server's default null handling, one null part
        ' makes the whole endereco or tel column null.
        cmd.CommandText = " SELECT" & _
                          "     o.OcorrenciaID, o.VitimasNM, o.DtHr AS dhInicio, o.OcorrenciaFinalDT AS dhfinal, r.RISCODS, tp.TipoDS, mot.MotivoDS, sol.SolicitanteNM,  tlog.Abreviatura + ' ' + o.Logradouro + ' ' + o.Numero AS endereco, o.Bairro, mun.Municipio, o.CEP, o.ReferenciaDS, ltp.LigacaoTPDS, orig.OrigemOcoDS, " & _
                          " '(' + o.TelefoneDDD + ')' + ' ' + o.TelefoneNM AS tel, o.QueixaDS " & _
                          " FROM " & _
                          "        Ocorrencia AS o LEFT OUTER JOIN " & _
                          " CLASSIFICACAO_RISCO AS r ON o.RISCOCOD = r.RISCOCOD LEFT OUTER JOIN " & _
                          " TBS_TP_Logradouro AS tlog ON o.LogradouroTP = tlog.Cod LEFT OUTER JOIN " & _
                          " LigacaoTP AS ltp ON o.LigacaoTPID = ltp.LigacaoTPID LEFT OUTER JOIN " & _
                          " OrigemOco AS orig ON o.OrigemOcoCOD = orig.OrigemOcoCOD LEFT OUTER JOIN " & _
                          " TBS_Municipios_IBGE AS mun ON o.MunicipioID = mun.Cod_Municipio LEFT OUTER JOIN " & _
                          " Solicitante AS sol ON o.OcorrenciaID = sol.OcorrenciaID LEFT OUTER JOIN " & _
                          " Motivo AS mot ON o.MotivoID = mot.MotivoID LEFT OUTER JOIN " & _
                          " Tipo AS tp ON o.TipoID = tp.TipoID " & _
                          " WHERE     (o.OcorrenciaID = @ocorrenciaID)"
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Lists the victims of the occurrence, one row per Vitimas row. Neighbourhood, street type,
    ''' sex, classification and age type are turned into descriptions by left joins, which leave
    ''' nulls when a code is unknown.
    ''' </summary>
    Public Function DadosVitima(ByVal ocorrenciaID As String) As DataTable

        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand

        cmd.CommandText = " SELECT" & _
                          "     vit.VitimaId, vit.VitimaNM, vit.CNS, vit.DocumentoNM, vit.Idade, i.IdadeTPDS, cvit.ClassifVitimaDS, sx.SexoDS, " & _
                          " tlog.Abreviatura, vit.Logradouro, vit.Numero, b.BairroDS " & _
                          " FROM " & _
                          "        Vitimas AS vit LEFT OUTER JOIN " & _
                          " TB_BAIRRO AS b ON vit.Bairro = b.Cod_Bairro LEFT OUTER JOIN " & _
                          " TBS_TP_Logradouro AS tlog ON vit.LogradouroTP = tlog.Cod LEFT OUTER JOIN " & _
                          " TBS_Sexo AS sx ON vit.Sexo = sx.SexoCOD LEFT OUTER JOIN " & _
                          " ClassifVitima AS cvit ON vit.ClassifVitimaID = cvit.ClassifVitimaID LEFT OUTER JOIN " & _
                          " IdadeTP AS i ON vit.IdadeTP = i.IdadeTP " & _
                          " WHERE     (vit.OcorrenciaID = @ocorrenciaID) "
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Function AvaliacaoNaoEstruturada(ByVal ocorrenciaID As String) As DataTable

        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand

        ' The INNER JOIN drops any evaluation whose OPERADORID has no row in OperadoresDados. Rows
        ' are grouped by victim, with the newest evaluation of each victim first.
        cmd.CommandText = " SELECT" & vbTab & "OCORRENCIA_AVALIACAO_INICIAL.VITIMAID, " &
                          " OCORRENCIA_AVALIACAO_INICIAL.OPERADORID,  " &
                          " OCORRENCIA_AVALIACAO_INICIAL.DTHR, " &
                          " OCORRENCIA_AVALIACAO_INICIAL.AVALICAO, " &
                          " OperadoresDados.OperadorNM  " &
                          " FROM OCORRENCIA_AVALIACAO_INICIAL  " &
                          " INNER JOIN OperadoresDados  " &
                          " ON OCORRENCIA_AVALIACAO_INICIAL.OPERADORID = OperadoresDados.OperadorID  " &
                          " WHERE OCORRENCIA_AVALIACAO_INICIAL.OCORRENCIAID = @ocorrenciaID" &
                          " ORDER BY OCORRENCIA_AVALIACAO_INICIAL.vitimaID, OCORRENCIA_AVALIACAO_INICIAL.DTHR desc "
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Returns each distinct FichaNM and TPAMBIENTEID pair answered for one victim, ordered by
    ''' TPAMBIENTEID and then by name. These are the values AvaliacaoEstruturada filters on through
    ''' its ficha and tpAmbienteID arguments.
    ''' </summary>
    Public Function SelecionaAvE(ByVal ocorrenciaID As String, ByVal vitimaID As Integer) As DataTable

        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand

        cmd.CommandText = " SELECT DISTINCT FichaNM, TPAMBIENTEID " &
                          " FROM QuestionarioRespostas WHERE ocorrenciaID = @ocorrenciaID and vitimaID = @vitimaID" &
                          " ORDER BY TPAMBIENTEID, fichaNM "
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        AdicionaParametro(cmd, "@vitimaID", vitimaID)

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Returns the answers to one question within one form, environment type and victim; pergunta
    ''' is matched against PERGUNTAID. The alternative is joined on both PERGUNTAID and
    ''' ALTERNATIVAID, so an answer whose alternative is absent from QUEST_ALTERNATIVA still comes
    ''' back, with ALTERNATIVADS null.
    ''' </summary>
    Public Function AvaliacaoEstruturada(ByVal ocorrenciaID As String, ByVal vitimaID As String,
                                         ByVal ficha As String, ByVal pergunta As String, ByVal tpAmbienteID As String) As DataTable

        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand
        cmd.CommandText = " SELECT TPAMBIENTEID, ALTERNATIVADS, PERGUNTATX, OperadorID, RegistroDT " &
                          " FROM QuestionarioRespostas qr " &
                          " LEFT JOIN QUEST_ALTERNATIVA T2 ON qr.PERGUNTAID = T2.PERGUNTAID " &
                          " AND qr.ALTERNATIVAID = T2.ALTERNATIVAID " &
                          " WHERE ocorrenciaID = @ocorrenciaID AND vitimaID = @vitimaID AND FichaNM = @ficha" &
                          " AND TPAMBIENTEID = @tpAmbienteID AND qr.PERGUNTAID = @pergunta"
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        AdicionaParametro(cmd, "@vitimaID", vitimaID)
        AdicionaParametro(cmd, "@ficha", ficha)
        AdicionaParametro(cmd, "@tpAmbienteID", tpAmbienteID)
        AdicionaParametro(cmd, "@pergunta", pergunta)

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Function DecisaoTecnica(ByVal ocorrenciaID As String) As DataTable

        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand

        ' Victim and operator names come from scalar subqueries, each null when its ID has no
        ' match. The STATUS <> 'A' test also drops rows whose STATUS is null, because a comparison
        ' with null is never true. Rows are grouped by victim, newest DECISAOID first. The
        ' transport description is looked up by DECISAO_GESTORAID.
        cmd.CommandText = "SELECT HDG.DECISAOID, HDG.OCORRENCIAID, HDG.VITIMAID, " &
                           " (SELECT VITIMANM FROM VITIMAS WHERE VITIMAID = HDG.VITIMAID) AS VITIMANM, " &
                           " HDG.DECISAO_GESTORAID, " &
                           " (SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = HDG.OPERADORID_DECISAO_GESTORAID) AS OPERADOR_DECISAO, " &
                           " HDG.DTHR_DECISAO_GESTORAID, HDG.DESTINOID, " &
                           " (SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = HDG.OPERADORID_DESTINOID) AS OPERADOR_DESTINO, " &
                           " HDG.DTHR_DESTINOID, HDG.INTERCORRENCIAID, " & _
                           " (SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = HDG.OPERADORID_INTERCORRENCIAID) AS OPERADOR_INTERCORRENCIA, " &
                           " HDG.DTHR_INTERCORRENCIAID, HDG.OBSERVACAO, HDG.STATUS, TD.TRANSPORTEDS AS TRANSPORTE, UD.UNIDADEDS AS DESTINO, " &
                           " IT.INTERCORRENCIADS AS INTERCORRENCIA" &
                           " FROM HISTORICO_DECISAO_GESTORA AS HDG " &
                           " LEFT JOIN INTERCORRENCIAS IT ON(IT.INTERCORRENCIAID=HDG.INTERCORRENCIAID)" &
                           " LEFT JOIN UNIDADESDESTINO UD ON (UD.UNIDADECOD=HDG.DESTINOID) " &
                           " LEFT JOIN TRANSPORTEDS TD ON (TD.TRANSPORTEID=HDG.DECISAO_GESTORAID) " &
                           " WHERE HDG.OCORRENCIAID = @ocorrenciaID" &
                           " AND HDG.STATUS <> 'A' ORDER BY HDG.VITIMAID, HDG.DECISAOID DESC, HDG.STATUS "
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Lists the recorded conducts of the occurrence ordered by victim. The vehicle is a left join,
    ''' so a conduct with no VEICULOID, or an unknown one, still appears with VEICULODS null.
    ''' </summary>
    Public Function Conclusao(ByVal ocorrenciaID As String) As DataTable

        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand

        cmd.CommandText = " SELECT HC.VITIMAID, HC.DTHR_CONDUTA, V.VEICULODS, HC.OBS_ENFERMAGEM, HC.OBS_MEDICO " & _
                          " FROM HISTORICO_CONDUTA HC LEFT JOIN VEICULOS V ON (HC.VEICULOID = V.VEICULOID) " & _
                          " WHERE OCORRENCIAID = @ocorrenciaID order by VitimaID "
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)


    End Function

    Public Function MovVeiculo(ByVal ocorrenciaID As String) As DataTable

        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand

        ' Lists each vehicle movement with its timestamps, from ENVIOEQUIPEDT through
        ' CHEGADABASEDT, in VeiculoSEQ order. The INNER JOIN leaves out movements whose VEICULOID
        ' is missing from VEICULOS.
        cmd.CommandText = " SELECT OM.VEICULOSEQ, OM.VEICULOID,VC.VEICULODS ,OM.ENVIOEQUIPEDT ,OM.SAIDABASEDT ,OM.CHEGADALOCALDT ,OM.SAIDALOCALDT ,OM.CHEGADADESTINODT ,OM.RETORNODESTINODT ,OM.CHEGADABASEDT " & _
                          " FROM OCORRENCIAMOVIMENTACAO OM INNER JOIN VEICULOS VC ON (OM.VEICULOID = VC.VEICULOID) " & _
                          " WHERE OCORRENCIAID = @ocorrenciaID ORDER BY VeiculoSEQ "
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Function MovOcorrencia(ByVal ocorrenciaID As String) As DataTable

        Dim cmd As Common.DbCommand = Acesso_Dados.CreateCommand

        ' Returns the occurrence's position records in OrigemDTHR order, with operator names
        ' resolved by subqueries. When OPERADORORIGEM matches no operator, including when it is
        ' null, ORIGEM reads 'LIGAÇÃO'; EFETUADO and DESTINO stay null in that case. The vbTab
        ' characters only add whitespace to the SQL.
        cmd.CommandText = " SELECT" & vbTab & vbTab & "(SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = PO.OPERADORID) AS EFETUADO," &
                          "ISNULL((SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = PO.OPERADORORIGEM),'LIGAÇÃO') AS ORIGEM, " &
                          "(SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = PO.OPERADORDESTINO) AS DESTINO, PO.OrigemDTHR AS DATA " &
                          " FROM  POSICAOOCORRENCIAS AS PO " &
                          " WHERE PO.OcorrenciaID = @ocorrenciaID ORDER BY PO.ORIGEMDTHR"
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)


        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

End Class
