''' <summary>
''' Read-only queries for an occurrence and vehicle dispatch view. They cover a filtered list of
''' open occurrences and per-occurrence detail: routing icons, dispatched vehicles and their
''' movement times, victims, crew, and the latest MEDICO and TARM operators. They also cover vehicle
''' type and status lists and a vehicle search. Every method builds a command from Acesso_Dados,
''' binds its inputs through the private AdicionaParametro helper, and returns the DataTable from
''' ExecuteReader. The ocorrenciaid values from the list are the key the other methods take.
''' saidas_Veiculo_Ocorrencia supplies the veiculoID and VeiculoSEQ pair that
''' saidas_Profissional_Veiculo needs.
''' </summary>
Public Class saidas
    ''' <summary>
    ''' Lists open occurrences (ocorrenciafinaldt null) that have a solicitante row and a
    ''' PosicaoOcorrencias row with no DestinoDTHR. Each row carries counts of victims, sent
    ''' vehicles and requested vehicles, the minutes open as text such as '35 min.', and a one-line
    ''' address. strFiltroTP chooses which column strFiltro is matched against.
    ''' </summary>
    Public Shared Function saidas_Posicao_Ocorrencia(ByVal strFiltro As String, ByVal strFiltroTP As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        ' DISTINCT folds back the duplicate rows that the joins to FORMEQUIPE_SolicitacaoVeiculo
        ' and PosicaoOcorrencias produce when an occurrence has several matching rows there.
        ' EnderecoOco is street type + street + number + ' - ' + bairro + ' / ' + municipality.
        ' The bairro part becomes '(bairro não informado)' when cod_Bairro is 0. With SQL Server's
        ' default null handling, any null part makes the whole address null.
        cmd.CommandText = "Select distinct  tOco.ocorrenciaid, " _
                        & "upper(tOco.OcorrenciaApelido) as ocorrenciaApelido, " _
                        & "upper(tSol.solicitantenm) SolicitanteNM, " _
                        & "(select count(*) from vitimas (nolock) where ocorrenciaid = tOco.ocorrenciaid) as NumeroVitimas, " _
                        & " (select count(*) from formequipe_solicitacaoveiculo where ocorrenciaid = tOco.ocorrenciaid and StatusEnvio = 1) as NumeroVeiculosEnviados, " _
                        & " (select count(*) from formequipe_solicitacaoveiculo where ocorrenciaid = tOco.ocorrenciaid) as NumeroVeiculosSolicitados, " _
                        & " convert(varchar,datediff(minute,tOco.dthr, getdate())) + ' min.' as TempoOcorrenciaAberta, " _
                        & " tOco.riscocod, " _
                        & " tOco.MunicipioID, tIBGE.Municipio," _
                        & "tOco.cod_Bairro," _
                        & "(select top 1 logradouro from tbs_tp_logradouro where cod = tOco.LogradouroTP) + ' ' + tOco.Logradouro + ' ' + tOco.numero + ' - ' + Case when(tOco.cod_Bairro=0) then '(bairro não informado)' else tOco.bairro end " _
                        & " + ' / ' + tIBGE.municipio as EnderecoOco " _
                        & " from ocorrencia tOco (nolock)" _
                        & "inner Join solicitante tSol on " _
                        & " (tOco.ocorrenciaid = tSol.ocorrenciaid  and tOco.ocorrenciafinaldt is null)  left join TBS_Municipios_IBGE tIBGE (nolock) on tIBGE.Cod_Municipio = tOco.MunicipioID left outer Join formequipe_solicitacaoveiculo tSolicVeic on " _
                        & " (tOco.ocorrenciaid = tSolicVeic.ocorrenciaid  and tSolicVeic.statusenvio not in (2,3,4,5))  inner Join posicaoocorrencias tPosOco on (tOco.ocorrenciaid = tPosOco.ocorrenciaid  and tPosOco.destinodthr is null) "

        ' Only codes 1, 2, 3, 4 and 6 append a WHERE clause. Any other code returns every open
        ' occurrence the joins allow.
        Select Case strFiltroTP
            Case "1"
                ' Matches inside the last four characters of the id. For example, an id ending in
                ' 0123 matches the filter '12', because '0123' contains '12'.
                cmd.CommandText += " where RIGHT(tOco.ocorrenciaid,4) like '%' + @filtro + '%'"
            Case "2"
                ' Cases 2 to 4 are substring matches. The wildcards are added in SQL around the
                ' bound value, so callers pass the bare text.
                cmd.CommandText += " where tOco.Logradouro like '%' + @filtro + '%'"
            Case "3"
                cmd.CommandText += " where tOco.OcorrenciaApelido like '%' + @filtro + '%'"
            Case "4"
                cmd.CommandText += " where tSol.solicitantenm like '%' + @filtro + '%'"
            Case "6"

                ' Keeps rows where strFiltro is the current destination operator, or where the
                ' destination is operator 93 and strFiltro is the origin. AND binds tighter than
                ' OR, so each pair of conditions forms one alternative.
                cmd.CommandText += " where (tPosOco.DestinoDTHR IS NULL) AND (tPosOco.OperadorDestino = @filtro)" _
                                    & " OR (tPosOco.DestinoDTHR IS NULL) AND (tPosOco.OperadorDestino = 93) AND (tPosOco.OperadorOrigem = @filtro)"
        End Select
        ' Bound for every code. A null strFiltro becomes an empty string, and in the LIKE cases
        ' '%' + '' + '%' matches every non-null value.
        AdicionaParametro(cmd, "@filtro", strFiltro)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Returns one row per routing step of the occurrence, newest RegistroDT first. The icon name
    ''' depends on the destination operator's ProfisionalTP (TARM, MEDICO or RADOPE), or on
    ''' destination 93 or 94 when the type matches none of those.
    ''' </summary>
    Public Shared Function saidas_Posicao_Icones(ByVal ocorrenciaID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "select tt.operadordestino," & _
                          "'IMAGE' = case when t.ProfisionalTP = 'TARM' then 'icone-telefone-ativo' when t.ProfisionalTP = 'MEDICO'   then 'icone-mala-ativo'  when t.ProfisionalTP = 'RADOPE'   then 'icone-cruz-ativo' when tt.operadordestino = '93' or tt.operadordestino = '94'  then 'icone-tempo-ativo' else 'VAZIO' end, " & _
                          "'STATUS' =  case when (tt.DestinoDTHR is null and  tt.LeituraDTHR is null)  and (tt.operadordestino <> '93' and tt.operadordestino <> '94') then 'off' when tt.DestinoDTHR is not null and  tt.LeituraDTHR is not null then 'on'when (tt.DestinoDTHR is  null and  tt.LeituraDTHR is  null) and (tt.operadordestino = '93' or tt.operadordestino = '94') then 'selec'when (tt.DestinoDTHR is null and  tt.LeituraDTHR is not null)  or tt.operadordestino = '93' or tt.operadordestino = '94' then 'selec' else 'VAZIO' end" & _
                          " from operadoresdados t inner join posicaoocorrencias tt on (t.OperadorID = tt.operadordestino) where tt.ocorrenciaid = @ocorrenciaID order by tt.registrodt desc"
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Returns the movement timestamps, from team sent through back at base, for each vehicle
    ''' request with StatusEnvio 1. Request and movement are matched on both occurrence and
    ''' VeiculoSEQ, so a vehicle sent twice yields two rows.
    ''' </summary>
    Public Shared Function saidas_Posicao_Veiculo(ByVal ocorrenciaID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select TVeicTP.VeiculoDS as VeiculoTP," _
                            & "tOcoMov.EnvioEquipeDT," _
                            & "tOcoMov.SaidaBaseDT," _
                            & "tOcoMov.ChegadaLocalDT," _
                            & "tOcoMov.SaidaLocalDT," _
                            & "tOcoMov.ChegadaDestinoDT," _
                            & "tOcoMov.RetornoDestinoDT," _
                            & "tOcoMov.ChegadaBaseDT," _
                            & "tVeic.VeiculoDS from FORMEQUIPE_SolicitacaoVeiculo tSolicVeic (nolock) inner join OcorrenciaMovimentacao tOcoMov (nolock) on tOcoMov.OcorrenciaID=tSolicVeic.OcorrenciaID and tOcoMov.veiculoSEQ = tSolicVeic.veiculoSEQ  inner join veiculos tVeic (nolock) on tVeic.veiculoID = tOcoMov.veiculoID inner join VeiculosTP  tVeicTP (nolock) on TVeicTP.VeiculoTP = tVeic.VeiculoTP" _
                            & " where tSolicVeic.StatusEnvio = 1 and tSolicVeic.ocorrenciaID = @ocorrenciaID"
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Victim names for one occurrence. The table is empty when the occurrence has no victims.
    ''' </summary>
    Public Shared Function saidas_Vitima_Ocorrencia(ByVal ocorrenciaID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select VitimaNM from Vitimas (nolock) where ocorrenciaID = @ocorrenciaID"
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Uses the same joins and StatusEnvio = 1 filter as saidas_Posicao_Veiculo, but returns the
    ''' veiculoID and VeiculoSEQ keys that saidas_Profissional_Veiculo takes.
    ''' </summary>
    Public Shared Function saidas_Veiculo_Ocorrencia(ByVal ocorrenciaID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select tVeic.veiculoID, tVeic.VeiculoDS, tSolicVeic.VeiculoSEQ from FORMEQUIPE_SolicitacaoVeiculo tSolicVeic (nolock) inner join OcorrenciaMovimentacao tOcoMov (nolock) on tOcoMov.OcorrenciaID=tSolicVeic.OcorrenciaID and tOcoMov.veiculoSEQ = tSolicVeic.veiculoSEQ  inner join veiculos tVeic (nolock) on tVeic.veiculoID = tOcoMov.veiculoID where tSolicVeic.StatusEnvio = 1 and tSolicVeic.ocorrenciaID = @ocorrenciaID"
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Crew of one vehicle on one occurrence. The vehicle is identified by veiculoID plus
    ''' VeiculoSEQ, so each dispatch of the same vehicle is queried on its own.
    ''' </summary>
    Public Shared Function saidas_Profissional_Veiculo(ByVal ocorrenciaID As String, ByVal veiculoID As String, ByVal veiculoSEQ As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        ' telProf is '  (' + DDD + ')' + number, so DDD '21' and number '40001234' give '
        ' (21)40001234'. A null DDD or number makes telProf null.
        cmd.CommandText = "select tProf.ProfissionalNM, ('  (' + tProf.profissionalTelefoneDDD + ')' +  tProf.ProfissionalTelefoneNM) as telProf " _
                        & "from FORMEQUIPE_OcorrenciaVeiculoProfissional tOcoProf (nolock) inner join Profissionais tProf (nolock) on tProf.ProfissionalID = tOcoProf.ProfissionalID " _
                        & "where ocorrenciaid =@ocorrenciaID and veiculoid=@veiculoID and VeiculoSEQ =@veiculoSEQ"
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        AdicionaParametro(cmd, "@veiculoID", veiculoID)
        AdicionaParametro(cmd, "@veiculoSEQ", veiculoSEQ)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Returns the upper-cased name of the MEDICO operator the occurrence was most recently routed
    ''' to, chosen by the latest origemdthr. There is no row if the occurrence was never routed to a
    ''' MEDICO operator.
    ''' </summary>
    Public Shared Function saidas_Busca_MedicoRegulador(ByVal ocorrenciaID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "select top 1 upper(od.OperadorNM) as NOME from operadoresdados od inner join  dbo.PosicaoOcorrencias pc on (od.operadorid = pc.OperadorDestino) " _
                        & "where ocorrenciaid = @ocorrenciaID and od.ProfisionalTP = 'MEDICO'" _
                        & " order by  origemdthr DESC "
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Works like saidas_Busca_MedicoRegulador but for TARM operators, and skips routing steps
    ''' whose destination is operator 93.
    ''' </summary>
    Public Shared Function saidas_Busca_Tarm(ByVal ocorrenciaID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "select top 1 upper(od.OperadorNM) as NOME from operadoresdados od inner join  dbo.PosicaoOcorrencias pc on (od.operadorid = pc.OperadorDestino) " _
                        & "where pc.OperadorDestino <> '93' and ocorrenciaid = @ocorrenciaID and od.ProfisionalTP = 'TARM'" _
                        & " order by  origemdthr DESC "
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Distinct type codes of active vehicles. saidas_pesquisa_veiculo treats '0' as no type
    ''' filter, so that value is free to act as the "all" entry.
    ''' </summary>
    Public Shared Function saidas_lista_VeiculoTP() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "select distinct VeiculoTP as COD from veiculos where RegAtivo = '1'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Distinct status codes in use by active vehicles, with their descriptions. Status '-' is
    ''' excluded, and the inner join drops any code missing from TBS_Situacao_Veiculo.
    ''' </summary>
    Public Shared Function saidas_lista_VeiculoST() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "select distinct tVeic.Status as Cod, tSit.SituacaoDS as Descricao  from veiculos tVeic (nolock) inner join TBS_Situacao_Veiculo tSit (nolock) on tVeic.Status = tSit.SituacaoCOD where tVeic.RegAtivo = '1' and tVeic.STATUS <> '-'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Searches active vehicles, optionally narrowed by type and by status, where '0' means no
    ''' filter. Each filter appends its clause and binds its parameter together, so the SQL text and
    ''' the parameter list stay in step.
    ''' </summary>
    Public Shared Function saidas_pesquisa_veiculo(ByVal str_VeiculoTP As String, _
                                                    ByVal str_VeiculoST As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "select vei.VeiculoDS as DESCRICAO, " & _
                            "vei.VeiculoTP as TIPO, " & _
                            "vei.VeiculoID as VeiculoID, " & _
                            "vei.status as STATUS_V, " & _
                            "vei.observacao as OBSERVACAO, " & _
                            "(select top 1 Status from formequipe_ocorrenciaveiculoprofissional where veiculoid = vei.veiculoid order by RegistroDT desc) as STATUS_FVP, " & _
                            "(select top 1 Status from formequipe_ocorrenciaveiculoprofissional where veiculoid = vei.veiculoid  and (status is null or status='R')  order by RegistroDT desc) as STATUS_FVP, " & _
                            " case when vei.status <> 'P' then (select top 1 ocorrenciaid from formequipe_ocorrenciaveiculoprofissional where veiculoid = vei.veiculoid and (status is null or status='R') order by RegistroDT desc) end as COD_OCORRENCIA " & _
                            "from veiculos vei (nolock) " & _
                            "where regativo=1 "

        ' Nothing compares equal to an empty string in VB, so a null str_VeiculoTP still adds the
        ' filter, bound to ''.
        If str_VeiculoTP <> "0" Then
            cmd.CommandText += " and vei.veiculoTP = @veiculoTP"
            AdicionaParametro(cmd, "@veiculoTP", str_VeiculoTP)
        End If
        If str_VeiculoST <> "0" Then
            cmd.CommandText += " and vei.status = @veiculoST"
            AdicionaParametro(cmd, "@veiculoST", str_VeiculoST)
        End If

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Movement timestamps of one vehicle on one occurrence, plus the occurrence start, its
    ''' nickname and the vehicle observation. Both keys sit in the join condition, so any other pair
    ''' produces no rows.
    ''' </summary>
    Public Shared Function saidas_pesquisa_veiculo_ocorrencia_movimentacao(ByVal ocorrenciaID As String, _
                                                                           ByVal veiculoID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "select veic.veiculoid as COD_VEICULO, veic.VeiculoDS as VEICULO, veic.VeiculoTP as TIPO_VEICULO, ocom.ChegadaBaseDT as 'CHEGADA_BASE', ocom.RetornoDestinoDT as 'RETORNO_DESTINO', ocom.ChegadaDestinoDT as 'CHEGADA_DESTINO', ocom.SaidaLocalDT as 'SAIDA_LOCAL', ocom.ChegadaLocalDT as 'CHEGADA_LOCAL', ocom.SaidaBaseDT as 'SAIDA_BASE', ocom.EnvioEquipeDT as 'ENVIO_EQUIPE', oco.dthr as 'INICIO_OCORRENCIA', oco.OcorrenciaApelido as 'APELIDO', veic.observacao as 'OBSERVACAO' from ocorrenciamovimentacao ocom (nolock) inner join veiculos veic on (ocom.veiculoid = veic.veiculoid) inner join ocorrencia oco on (ocom.ocorrenciaid = oco.ocorrenciaid and oco.ocorrenciaid = @ocorrenciaID and veic.veiculoID=@veiculoID) "
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        AdicionaParametro(cmd, "@veiculoID", veiculoID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Returns the nickname of a single occurrence looked up by its id.
    ''' </summary>
    Public Shared Function saidas_busca_apelido_ocorrencia(ByVal ocorrenciaId As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "select OcorrenciaApelido from ocorrencia (nolock) where ocorrenciaID=@ocorrenciaID"
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaId)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Adds a named parameter to cmd, binding a null valor as an empty string so no parameter
    ''' carries Nothing. Every input in this class passes through here as a string.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal cmd As System.Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim prm = cmd.CreateParameter
        prm.ParameterName = nome
        prm.Value = If(valor, String.Empty)
        cmd.Parameters.Add(prm)
    End Sub

End Class
