Imports System.Data.SqlClient
Imports System.Web.UI.WebControls



''' <summary>
''' Shared query helpers that each build one command with Acesso_Dados.CreateCommand, bind any
''' caller strings through adiciona_parametro and return the DataTable from
''' Acesso_Dados.ExecuteReader. The class keeps no state, so the calls can come in any order. Most
''' queries are keyed by an occurrence ID, and many use the SQL Server (nolock) hint, which reads
''' without waiting on locks and can return rows from uncommitted transactions.
''' </summary>
Public Class cl_ficha

    ''' <summary>
    ''' Every value is bound as a string, and Nothing becomes an empty string, so the parameter is
    ''' never sent as NULL. The provider works out the SQL type from the string value.
    ''' </summary>
    Private Shared Sub adiciona_parametro(ByVal cmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim parametro As Common.DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nome
        parametro.Value = If(valor, "")
        cmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' Reads the single system setting stored under the key 'CENTRAL-NOME'. The returned table is
    ''' empty if that key has no row.
    ''' </summary>
    Public Shared Function busca_central() As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select valor from ParametrosSistema (nolock) where chave='CENTRAL-NOME'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Returns only OperadorApelido for the given operator ID. An unknown ID gives an empty table.
    ''' </summary>
    Public Shared Function busca_operador(ByVal str_operadorID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select OperadorApelido from OperadoresDados (nolock) where operadorID = @operadorID"
        adiciona_parametro(cmd, "@operadorID", str_operadorID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Fetches the occurrence's own fields together with the descriptions of its tipo, motivo and
    ''' risk classification, for one occurrence ID.
    ''' </summary>
    Public Shared Function busca_dados_ocorrencia(ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' All three joins are inner joins. If the occurrence's tipo, motivo or risk code has no
        ' matching lookup row, the query returns no row at all rather than a row with blank
        ' descriptions.
        cmd.CommandText = "Select dthr, OcorrenciaFinalDT , VitimasNM, tipods, motivods, riscods " & _
                          "from ocorrencia t1 (nolock) " & _
                          "inner join tipo t2 (nolock) on t2.tipoid = t1.tipoid " & _
                          " inner join motivo t3 (nolock) on t3.motivoid = t1.motivoid  " & _
                          " inner join CLASSIFICACAO_RISCO t4 (nolock) on t4.riscocod=t1.riscocod" & _
                          " where ocorrenciaID = @ocorrenciaID"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Builds the address and requester block of the occurrence from six joined tables.
    ''' </summary>
    Public Shared Function busca_endereco_ocorrencia(ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Every join here is an inner join. The result has one row per Solicitante row of the
        ' occurrence, so a second requester repeats the address. It has no rows if the
        ' municipality, street type, origin or call type lookup is missing.
        cmd.CommandText = "Select t1.logradouro, t1.numero, t1.bairro, t1.cep, t1.referenciaDS, t3.municipio, t2.solicitanteNM, t4.abreviatura, t1.telefoneDDD, t1.telefoneNM, t5.OrigemOcoDS, t1.queixaDS, t6.ligacaoTPDS " & _
                          "from ocorrencia t1 (nolock)  " & _
                          "inner join Solicitante t2 (nolock) on t2.ocorrenciaID = t1.ocorrenciaID  " & _
                          "inner join TBS_Municipios_IBGE t3 (nolock) on t3.Cod_Municipio = t1.MunicipioID " & _
                          " inner join TBS_TP_Logradouro t4 (nolock) on t4.cod=t1.logradouroTP " & _
                          " inner join OrigemOco t5 (nolock) on t5.origemOcoCOD = t1.OrigemOcoCOD " & _
                          " inner join LigacaoTP t6 (nolock) on t6.ligacaoTPID = t1.ligacaoTPID" & _
                          " where t1.ocorrenciaID = @ocorrenciaID"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Lists every victim of the occurrence in VitimaID order. The left joins keep a victim even
    ''' when its age type, classification, sex, street type or bairro has no lookup row; those
    ''' columns then come back NULL.
    ''' </summary>
    Public Shared Function busca_vitima(ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' endereco is joined with the + operator. Under SQL Server's default null handling, one
        ' NULL part, such as a victim with no bairro match, makes the whole endereco NULL instead
        ' of a partial address.
        cmd.CommandText = "Select vitimaID, VitimaNM, CNS,idade,idadeTPDS, ClassifVitimaDS, SexoDS, (t5.logradouro + ' ' + t1.logradouro + ' ' +  t1.numero + ' ' + t6.bairroDS) as endereco , t1.documentoNM " & _
                          "from Vitimas t1 (nolock) " & _
                          "left join IdadeTP t2 (nolock) on t2.idadeTP=t1.idadeTP " & _
                          "left join ClassifVitima t3 (nolock) on t3.ClassifVitimaID=t1.ClassifVitimaID " & _
                          "left join TBS_Sexo t4 (nolock) on t4.SexoCOD=t1.Sexo " & _
                          "left join TBS_TP_Logradouro t5 (nolock) on t5.cod=t1.logradouroTP " & _
                          "left join TB_BAIRRO t6 (nolock) on t6.cod_bairro=t1.bairro" & _
                          " where ocorrenciaID = @ocorrenciaID" & _
                          " order by VitimaID"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Returns the initial evaluations of all victims in the occurrence, each with the author's
    ''' name. Rows are grouped by VITIMAID, and within a victim the newest DTHR comes first, so the
    ''' first row for each victim is its latest evaluation. The inner join drops an evaluation whose
    ''' OPERADORID has no OperadoresDados row.
    ''' </summary>
    Public Shared Function Busca_Avaliacao_Medica(ByVal Str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT" & _
                                    " OCORRENCIA_AVALIACAO_INICIAL.VITIMAID," & _
                                    " OCORRENCIA_AVALIACAO_INICIAL.OPERADORID," & _
                                    " OCORRENCIA_AVALIACAO_INICIAL.DTHR," & _
                                    " OCORRENCIA_AVALIACAO_INICIAL.AVALICAO," & _
                                    " OperadoresDados.OperadorNM" & _
                                " FROM" & _
                                    " OCORRENCIA_AVALIACAO_INICIAL" & _
                                " INNER JOIN OperadoresDados ON" & _
                                    " OCORRENCIA_AVALIACAO_INICIAL.OPERADORID = OperadoresDados.OperadorID" & _
                                " WHERE" & _
                                    " OCORRENCIA_AVALIACAO_INICIAL.OCORRENCIAID=@ocorrenciaID" & _
                                " order by OCORRENCIA_AVALIACAO_INICIAL.vitimaID, OCORRENCIA_AVALIACAO_INICIAL.DTHR desc"
        adiciona_parametro(cmd, "@ocorrenciaID", Str_ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Loads the decision history of the occurrence. Correlated subqueries turn the victim ID and
    ''' the three operator IDs (decision, destination, intercurrence) into names. Left joins add the
    ''' transport, destination unit and intercurrence descriptions.
    ''' </summary>
    Public Shared Function Busca_Decisao_Tecnica(ByVal Str_ocorrenciaID As String) As DataTable

        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand()

        ' STATUS <> 'A' drops rows with status 'A'. It also drops rows whose STATUS is NULL,
        ' because a comparison with NULL is never true. TRANSPORTE comes from matching
        ' TRANSPORTEID against DECISAO_GESTORAID. Rows are ordered per victim, highest DECISAOID
        ' first.
        cmd.CommandText = "SELECT HDG.DECISAOID, HDG.OCORRENCIAID, HDG.VITIMAID, (SELECT VITIMANM FROM VITIMAS WHERE VITIMAID = HDG.VITIMAID) AS VITIMANM, HDG.DECISAO_GESTORAID, (SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = HDG.OPERADORID_DECISAO_GESTORAID) AS OPERADOR_DECISAO, HDG.DTHR_DECISAO_GESTORAID, HDG.DESTINOID, (SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = HDG.OPERADORID_DESTINOID) AS OPERADOR_DESTINO, HDG.DTHR_DESTINOID, HDG.INTERCORRENCIAID, (SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = HDG.OPERADORID_INTERCORRENCIAID) AS OPERADOR_INTERCORRENCIA, HDG.DTHR_INTERCORRENCIAID, HDG.OBSERVACAO, HDG.STATUS, TD.TRANSPORTEDS AS TRANSPORTE, UD.UNIDADEDS AS DESTINO, IT.INTERCORRENCIADS AS INTERCORRENCIA FROM HISTORICO_DECISAO_GESTORA HDG LEFT JOIN INTERCORRENCIAS IT ON(IT.INTERCORRENCIAID=HDG.INTERCORRENCIAID) LEFT JOIN UNIDADESDESTINO UD ON (UD.UNIDADECOD=HDG.DESTINOID) LEFT JOIN TRANSPORTEDS TD ON (TD.TRANSPORTEID=HDG.DECISAO_GESTORAID)  WHERE HDG.OCORRENCIAID = @ocorrenciaID AND HDG.STATUS <> 'A' ORDER BY HDG.VITIMAID, HDG.DECISAOID DESC, HDG.STATUS "
        adiciona_parametro(cmd, "@ocorrenciaID", Str_ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)


    End Function
    ''' <summary>
    ''' Conduct history of the occurrence. The left join keeps entries with no vehicle, leaving
    ''' VEICULODS NULL. Only VitimaID is ordered, so the order of rows within one victim is not
    ''' fixed by this query.
    ''' </summary>
    Public Shared Function Busca_Conduta(ByVal Str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT HC.VITIMAID, HC.DTHR_CONDUTA, V.VEICULODS, HC.OBS_ENFERMAGEM, HC.OBS_MEDICO " & _
            "FROM HISTORICO_CONDUTA HC " & _
            "LEFT JOIN VEICULOS V ON (HC.VEICULOID = V.VEICULOID) WHERE OCORRENCIAID = @ocorrenciaID order by VitimaID "
        adiciona_parametro(cmd, "@ocorrenciaID", Str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Vehicle movement timestamps, one row per OCORRENCIAMOVIMENTACAO row, in VeiculoSEQ order.
    ''' The inner join drops movements whose VEICULOID has no VEICULOS row.
    ''' </summary>
    Public Shared Function Busca_Movimentacao_Veiculo(ByVal Str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT OM.VEICULOSEQ, OM.VEICULOID,VC.VEICULODS ,OM.ENVIOEQUIPEDT ,OM.SAIDABASEDT ,OM.CHEGADALOCALDT ,OM.SAIDALOCALDT ,OM.CHEGADADESTINODT ,OM.RETORNODESTINODT ,OM.CHEGADABASEDT  FROM OCORRENCIAMOVIMENTACAO OM INNER JOIN VEICULOS VC ON (OM.VEICULOID = VC.VEICULOID) WHERE OCORRENCIAID = @ocorrenciaID order by VeiculoSEQ"
        adiciona_parametro(cmd, "@ocorrenciaID", Str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Position history of the occurrence in OrigemDTHR order. Subqueries resolve who made each
    ''' move, the origin operator and the destination operator to names.
    ''' </summary>
    Public Shared Function Busca_Movimentacao_Ocorrencia(ByVal Str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand()
        ' When OPERADORORIGEM is NULL or matches no operator, ORIGEM reads 'LIGAÇÃO'. EFETUADO and
        ' DESTINO have no such fallback and come back NULL. The vbTab pieces only add whitespace
        ' to the SQL text.
        cmd.CommandText = "SELECT  " & _
               vbTab & "(SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = PO.OPERADORID) AS EFETUADO, " & _
               vbTab & "ISNULL((SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = PO.OPERADORORIGEM),'LIGAÇÃO') AS ORIGEM, " & _
               vbTab & "(SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = PO.OPERADORDESTINO) AS DESTINO, " & _
               vbTab & "PO.OrigemDTHR AS DATA FROM  " & _
               vbTab & "POSICAOOCORRENCIAS PO where " & _
               vbTab & "PO.OcorrenciaID =@ocorrenciaID ORDER BY " & _
               vbTab & "PO.ORIGEMDTHR "
        adiciona_parametro(cmd, "@ocorrenciaID", Str_ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Structured questionnaire answers for one victim of one occurrence, ordered by environment,
    ''' question and form name.
    ''' </summary>
    Public Shared Function Busca_Avaliacao_Estruturada(ByVal Str_ocorrenciaID As String, ByVal str_vitimaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand()

        ' The CASE maps TPAMBIENTEID 1, 2 and 3 to display labels and any other value to NULL.
        ' resposta takes the chosen alternative's text, or the free text PERGUNTATX when the left
        ' join finds no alternative. The inner joins drop answers whose question or operator row
        ' is missing.
        cmd.CommandText = "select " &
        " (case  t1.TPAMBIENTEID" &
        " when 1 then ('a distância') " &
        " when 2 then ('no local') " &
        "  when 3 then 'em tranporte'" &
        " end) as ambiente," &
        " t1.FichaNM ," &
        " t2.PERGUNTADS," &
        " isnull(t3.ALTERNATIVADS, t1.PERGUNTATX) as resposta ," &
        "t4.OperadorApelido," &
        " t1.RegistroDT  " &
        " from dbo.QuestionarioRespostas t1 (nolock)" &
        " inner join QUEST_PERGUNTA t2 (nolock) on t2.PERGUNTAID = t1.perguntaid" &
        " left join QUEST_ALTERNATIVA t3 (nolock) on t3.ALTERNATIVAID = t1.ALTERNATIVAID" &
        " inner join OperadoresDados t4 (nolock) on t4.OperadorID =t1.operadorid" &
        " where(OcorrenciaID = @ocorrenciaID And t1.vitimaid = @vitimaID)order by TPAMBIENTEID, t1.PERGUNTAID , fichanm"
        adiciona_parametro(cmd, "@ocorrenciaID", Str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Distinct FichaNM and TPAMBIENTEID pairs answered for the victim. They come in the same
    ''' environment-then-form order that Busca_Avaliacao_Estruturada uses.
    ''' </summary>
    Public Shared Function seleciona_ficha_questionario(ByVal str_ocorrenciaID As String, ByVal str_vitimaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand

        cmd.CommandText = "SELECT distinct FichaNM, TPAMBIENTEID from QuestionarioRespostas where ocorrenciaID = @ocorrenciaID " & _
        "and vitimaID = @vitimaID order by TPAMBIENTEID, fichaNM"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' The answer to one question in one form and environment for a victim. The left join matches
    ''' on both PERGUNTAID and ALTERNATIVAID. A free-text answer therefore has ALTERNATIVADS NULL
    ''' and its text in PERGUNTATX. Nothing in the query limits the result to one row.
    ''' </summary>
    Public Shared Function seleciona_resposta(ByVal str_ocorrenciaID As String, ByVal str_vitimaID As String, ByVal str_ficha As String, ByVal str_pergunta As String, str_tpambienteID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand

        cmd.CommandText = "SELECT TPAMBIENTEID, ALTERNATIVADS, PERGUNTATX, OperadorID, RegistroDT from QuestionarioRespostas T1  " & _
                          "LEFT join QUEST_ALTERNATIVA T2 on T1.PERGUNTAID = T2.PERGUNTAID  " & _
                          "AND T1.ALTERNATIVAID=T2.ALTERNATIVAID " & _
                          " where ocorrenciaID = @ocorrenciaID and vitimaID = @vitimaID and FichaNM = @ficha and TPAMBIENTEID = @tpambienteID and T1.PERGUNTAID = @pergunta"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)
        adiciona_parametro(cmd, "@ficha", str_ficha)
        adiciona_parametro(cmd, "@tpambienteID", str_tpambienteID)
        adiciona_parametro(cmd, "@pergunta", str_pergunta)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Only the VitimaId column of each victim in the occurrence. There is no ORDER BY, so row
    ''' order is whatever the server returns.
    ''' </summary>
    Public Shared Function seleciona_vitima(ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Common.DbCommand
        cmd = Acesso_Dados.CreateCommand

        cmd.CommandText = "Select VitimaId from Vitimas (nolock) where ocorrenciaID = @ocorrenciaID"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

End Class
