Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit
Imports alrotix

''' <summary>
''' The tools on one occurrence over HTTP: compact record, vehicle release, queue repair and full
''' report as an administrator of the test's own, the structured evaluation as a doctor; the
''' closing rules through encerramento_validacao.
''' </summary>
Public Class OcorrenciaTests

    Private ReadOnly nav As New Navegador()
    ''' <summary>
    ''' Cria returns the nickname and leaves the id in UltimoID. Field initializers run in order, so
    ''' the next field captures this operator's id. xUnit builds a new instance for each test, so
    ''' each test gets its own administrator and browser.
    ''' </summary>
    Private ReadOnly apelido As String = Operadores.Cria("ADM", 1)
    Private ReadOnly adminID As Integer = Operadores.UltimoID

    Public Sub New()
        ' Culture-dependent conversions in the test, such as the dates formatted for assertions,
        ' then follow pt-BR.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("pt-BR")
    End Sub

    ''' <summary>An open occurrence of now with type, motive, address and requester.</summary>
    Private Shared Function Aberta() As Long
        ' fechada:=False leaves the closing date null, so the occurrence is open. Completa adds
        ' the type, motive, address and requester that the pages join to.
        Dim id = Ocorrencias.Cria(Date.Now.AddMinutes(-30), fechada:=False)
        Ocorrencias.Completa(id)
        Return id
    End Function

    ''' <summary>An alternative of question 202 (the victim's situation), CONSCIENTE TESTE; returns its id.</summary>
    Private Shared Function Alternativa202() As Integer
        ' The id is drawn from 900000 to 999998, since the upper bound is exclusive. The DELETE
        ' removes a row a previous run may have left with the same id, so the insert does not
        ' collide.
        Dim alternativa = New Random().Next(900000, 999999)
        Banco.Executa("DELETE FROM QUEST_ALTERNATIVA WHERE ALTERNATIVAID = @a INSERT INTO QUEST_ALTERNATIVA (ALTERNATIVAID, ALTERNATIVADS, QUESTIONARIOID, PERGUNTAID, ALTERNATIVAST, ALTERNATIVASQ) VALUES (@a, 'CONSCIENTE TESTE', 36, 202, 1, 1)", "@a", alternativa)
        Return alternativa
    End Function

    ''' <summary>
    ''' A ficha of the structured evaluation, saved as lnk_confirma_Click saves it: the scene items
    ''' (202 with the alternative given), then the vital signs (FC given, the others empty).
    ''' </summary>
    Private Shared Sub SalvaFicha(id As Long, vitima As Integer, ficha As Integer, alternativa As Integer, fc As String)
        ' One call per question, 13 in all. Questions 202 to 205 go under "45" with the text
        ' "null" as their value; 206 to 214 go under "46" with an empty value, except 208, which
        ' holds fc. Only 202 carries the alternative; the rest pass 0.
        For pergunta = 202 To 214
            avaliacao.registra_avaliacao(id.ToString, vitima.ToString, "36", "2", If(pergunta < 206, "45", "46"), pergunta.ToString,
                                         If(pergunta = 202, alternativa, 0).ToString, If(pergunta < 206, "null", If(pergunta = 208, fc, "")), "1", ficha.ToString)
        Next
    End Sub

    <Fact>
    Public Sub Ficha_resumida_e_relatorio_geral_mostram_as_avaliacoes_de_duas_vitimas()
        Dim dia = Ocorrencias.DiaLivre()
        ' A free day keeps this occurrence apart from the rows other tests create.
        Dim id = Ocorrencias.Cria(dia.AddHours(8))
        Ocorrencias.Completa(id)
        Dim vitimas = {Ocorrencias.CriaVitima(id, "F", 40), Ocorrencias.CriaVitima(id, "M", 30)}
        ' Completa gives the motive a random description, so the expected text is read back from
        ' the database.
        Dim motivo = CStr(Banco.Valor("SELECT MotivoDS FROM Motivo m JOIN Ocorrencia o ON o.MotivoID = m.MotivoID WHERE o.OcorrenciaID = @id", "@id", id))
        Dim alternativa = Alternativa202()
        ' Two fichas of the first victim, one of the second.
        SalvaFicha(id, vitimas(0), 1, alternativa, "FC181")
        SalvaFicha(id, vitimas(0), 2, alternativa, "FC182")
        SalvaFicha(id, vitimas(1), 1, alternativa, "FC183")

        ' The record is opened before signing in and is still expected to answer 200.
        nav.Abre("ficha_ocorrenciaM.aspx?OcoCodId=" & id)
        Assert.Equal(200, nav.Status)
        Assert.Matches("id=""lbl_numOcorrencia""[^>]*>" & id & "<", nav.Html)
        For Each texto In {"SOLICITANTE TESTE", motivo, "DAS FLORES", "VITIMA TESTE"}
            Assert.Contains(texto, nav.Texto)
        Next
        ' Each ficha under its victim's number, with the scene alternative and the vital sign.
        Assert.Matches("numero-vitima'> 1</p> Vítima(.|\n)*?CONSCIENTE TESTE(.|\n)*?>FC181<(.|\n)*?numero-vitima'> 1</p> Vítima(.|\n)*?>FC182<(.|\n)*?numero-vitima'> 2</p> Vítima(.|\n)*?>FC183<", nav.Texto)

        ' The general report is opened only after signing in as the test's administrator.
        Operadores.Entra(nav, apelido)
        nav.Abre("RelatGeral_Ocorrencia.aspx?OcorrenciaID=" & id)
        For Each texto In {"SITUAÇÃO DA VÍTIMA", "CONSCIENTE TESTE", "FC181", "FC182", "FC183"}
            Assert.Contains(texto, nav.Texto)
        Next
    End Sub

    <Fact>
    Public Sub Veiculo_listado_liberado_e_fora_da_lista()
        Dim id = Aberta()
        Dim liberado = Ocorrencias.CriaEnvio(id, "USA", 1)
        Dim outro = Ocorrencias.CriaEnvio(id, "USB", 2)
        Banco.Executa("UPDATE Ocorrencia SET OcorrenciaApelido = NULL WHERE OcorrenciaID = @id", "@id", id)

        Operadores.Entra(nav, apelido)
        nav.Abre("CancelaVeiculo.aspx?ocoId=" & id)
        ' The href is matched as it appears in HTML, with &amp; between parameters. Its decoded
        ' form is what Abre requests below.
        Dim link = Regex.Match(nav.Html, "href=""(CancelaVeiculo\.aspx\?ocoId=" & id & "&amp;cancelVeicId=" & liberado & "&amp;vseq=1)""")
        Assert.True(link.Success, nav.Html)
        Assert.Contains("cancelVeicId=" & outro & "&amp;vseq=2", nav.Html)

        nav.Abre(WebUtility.HtmlDecode(link.Groups(1).Value))
        Assert.Contains("Veículo Liberado", nav.Texto)
        Assert.Equal("L", CStr(Banco.Valor("SELECT Status FROM Veiculos WHERE VeiculoID = @v", "@v", liberado)))
        ' One query joins StatusEnvio and CancelTP, so "3/55" checks both fields of the released
        ' seq 1 at once.
        Assert.Equal("3/55", CStr(Banco.Valor("SELECT CAST(StatusEnvio AS varchar) + '/' + CAST(CancelTP AS varchar) FROM FORMEQUIPE_SolicitacaoVeiculo WHERE OcorrenciaID = @o AND VeiculoSEQ = 1", "@o", id)))
        ' Seq 2 keeps the 1 that CriaEnvio gave it, so releasing one vehicle leaves the other
        ' request alone.
        Assert.Equal(1, CInt(Banco.Valor("SELECT StatusEnvio FROM FORMEQUIPE_SolicitacaoVeiculo WHERE OcorrenciaID = @o AND VeiculoSEQ = 2", "@o", id)))

        nav.Clica("bt_voltar")
        Assert.EndsWith("CancelaVeiculo.aspx?ocoId=" & id, nav.Url)
        ' The trailing "&amp;" stops an id such as 12 from matching inside 123.
        Assert.DoesNotContain("cancelVeicId=" & liberado & "&amp;", nav.Html)
        Assert.Contains("cancelVeicId=" & outro & "&amp;", nav.Html)
    End Sub

    <Fact>
    Public Sub Fila_do_medico_presa_e_corrigida()
        Dim id = Aberta()
        ' The declarators run left to right, so medicoID is read after the doctor is created and
        ' is that doctor's id.
        Dim medico = Operadores.Cria("MEDICO", 0), medicoID = Operadores.UltimoID
        Dim vitimas = {Ocorrencias.CriaVitima(id, "M", 30), Ocorrencias.CriaVitima(id, "F", 8)}
        ' Both victims placed with the doctor, read and never forwarded: stuck.
        ocorrencia.Reg_PosicaoOcorrencia(id.ToString, medicoID.ToString)

        Operadores.Entra(nav, apelido)
        nav.Abre("CorrigeFila.aspx?ocoId=" & id)
        ' Only the doctor's queue repair is offered, since no vehicle request exists here.
        Assert.Contains("bt_fixFila_med", nav.Html)
        Assert.DoesNotContain("bt_fixFila_rad", nav.Html)
        nav.Clica("bt_fixFila_med")
        Assert.Contains("Fila Corrigida", nav.Texto)

        ' Each victim's stuck row closed (forwarded, 94) and each victim back in the queue.
        For Each vitima In vitimas
            Assert.Equal(94, CInt(Banco.Valor("SELECT EncaminhamentoTP FROM PosicaoOcorrencias WHERE OcorrenciaID = @o AND VitimaID = @v AND LeituraDTHR IS NOT NULL AND DestinoDTHR IS NOT NULL", "@o", id, "@v", vitima)))
            ' Exactly one new open row per victim must point to 94 and come from the doctor.
            Assert.Equal(1, CInt(Banco.Valor("SELECT COUNT(*) FROM PosicaoOcorrencias WHERE OcorrenciaID = @o AND VitimaID = @v AND DestinoDTHR IS NULL AND LeituraDTHR IS NULL AND OperadorDestino = 94 AND OperadorOrigem = @m", "@o", id, "@v", vitima, "@m", medicoID)))
        Next
        nav.Abre("CorrigeFila.aspx?ocoId=" & id)
        ' After the repair, the page finds nothing left to correct.
        Assert.Contains("Não há correção em fila para a ocorrência nº " & id, nav.Texto)
    End Sub

    <Fact>
    Public Sub Fila_do_radio_presa_e_corrigida_sem_reabrir_o_envio_cancelado()
        Dim id = Aberta()
        Ocorrencias.CriaEnvio(id, "USA", 1)
        Ocorrencias.CriaEnvio(id, "USB", 2)
        ' Seq 1 taken by a radio operator and left (4); seq 2 released before (3, reason 55).
        Banco.Executa("UPDATE FORMEQUIPE_SolicitacaoVeiculo SET StatusEnvio = CASE VeiculoSEQ WHEN 1 THEN 4 ELSE 3 END, CancelTP = CASE VeiculoSEQ WHEN 1 THEN NULL ELSE 55 END WHERE OcorrenciaID = @o", "@o", id)

        Operadores.Entra(nav, apelido)
        nav.Abre("CorrigeFila.aspx?ocoId=" & id)
        Assert.Contains("bt_fixFila_rad", nav.Html)
        Assert.DoesNotContain("bt_fixFila_med", nav.Html)
        nav.Clica("bt_fixFila_rad")
        Assert.Contains("Fila Corrigida", nav.Texto)
        ' Seq 1, left at 4, goes back to 0.
        Assert.Equal(0, CInt(Banco.Valor("SELECT StatusEnvio FROM FORMEQUIPE_SolicitacaoVeiculo WHERE OcorrenciaID = @o AND VeiculoSEQ = 1", "@o", id)))
        ' Seq 2 stays at 3.
        Assert.Equal(3, CInt(Banco.Valor("SELECT StatusEnvio FROM FORMEQUIPE_SolicitacaoVeiculo WHERE OcorrenciaID = @o AND VeiculoSEQ = 2", "@o", id)))
    End Sub

    <Fact>
    Public Sub Avaliacao_estruturada_gravada_listada_enfileirada_em_espera_e_encerrada()
        Dim id = Aberta()
        Dim vitimas = {Ocorrencias.CriaVitima(id, "M", 30), Ocorrencias.CriaVitima(id, "F", 8)}
        Dim alternativa = Alternativa202()
        ' Both fichas start with FichaLocal = 1; the save below is expected to change the first
        ' victim's to 2.
        Banco.Executa("INSERT INTO FichaOcorrenciaVitima (OcorrenciaID, VitimaID, FichaDistancia, FichaLocal, FichaTransporte) VALUES (@o, @v1, 1, 1, 1), (@o, @v2, 1, 1, 1)",
                      "@o", id, "@v1", vitimas(0), "@v2", vitimas(1))
        ' Response times: the highest event reached is 7, which closes with grade 2.
        Dim tempo = CInt(Banco.Valor("INSERT INTO TEMPO_RESPOSTA (OCORRENCIA_ID, DT_INICIO, FINALIZADO, ATIVO) VALUES (@o, GETDATE(), 0, 0) SELECT SCOPE_IDENTITY()", "@o", id))
        Banco.Executa("INSERT INTO TEMPO_RESP_ITENS (COD_EVENTO_INICIO, COD_EVENTO_FIM, DT_INICIO_EVENTO, DT_FINAL_EVENTO, COD_TEMPO_RESP) VALUES (6, 7, GETDATE(), GETDATE(), @t)", "@t", tempo)
        Dim pagina = "frm_Avaliacao_Estruturada.aspx?OcorrenciaID=" & id
        ' The structured evaluation is used by a newly created doctor, not by the class's
        ' administrator.
        Operadores.Entra(nav, Operadores.Cria("MEDICO", 0))

        nav.Abre(pagina)
        Assert.Contains(">" & id & "<", nav.Html)
        Assert.Contains("value=""" & vitimas(1) & """", nav.Html)
        ' Fields are given by control id and resolved through Nome. The radio value "2" is what
        ' the count below finds as TPAMBIENTEID = 2, and "88" is the FC that must show in the
        ' listing.
        nav.Clica("lnk_confirma", Navegador.Campos("ddl_Paciente", vitimas(0).ToString, "rbd_tp_avalicao", "2", "ddl_P01", alternativa.ToString, "txt_FC", "88", "tx_satO2", "97"))
        ' Thirteen answers in the victim's ficha 1 on site, listed with the scene item and the vital sign.
        Assert.Equal(13, CInt(Banco.Valor("SELECT COUNT(*) FROM QuestionarioRespostas WHERE OcorrenciaID = @o AND VitimaID = @v AND FichaNM = 1 AND TPAMBIENTEID = 2", "@o", id, "@v", vitimas(0))))
        Assert.Equal(2, CInt(Banco.Valor("SELECT FichaLocal FROM FichaOcorrenciaVitima WHERE OcorrenciaID = @o AND VitimaID = @v", "@o", id, "@v", vitimas(0))))
        Assert.Matches("CONSCIENTE TESTE(.|\n)*>88<", nav.Html)

        ' Queue with the confirmed risk, then hold: each victim's open position moves to 94, then 93.
        nav.Clica("lnk_Fila", Navegador.Campos("chk_classificarisco", "2"))
        Assert.Equal(2, CInt(Banco.Valor("SELECT Risco_Comprovado FROM Ocorrencia WHERE OcorrenciaID = @o", "@o", id)))
        ' Two victims give two open positions pointing to 94.
        Assert.Equal(2, CInt(Banco.Valor("SELECT COUNT(*) FROM PosicaoOcorrencias WHERE OcorrenciaID = @o AND OperadorDestino = 94 AND DestinoDTHR IS NULL", "@o", id)))
        ' Clica posts the form found in Html, so the evaluation page is reloaded before the next
        ' action.
        nav.Abre(pagina)
        nav.Clica("lnk_Espera")
        Assert.Equal(2, CInt(Banco.Valor("SELECT COUNT(*) FROM PosicaoOcorrencias WHERE OcorrenciaID = @o AND OperadorDestino = 93 AND DestinoDTHR IS NULL", "@o", id)))

        ' Closing waits for the technical decision.
        Banco.Executa("INSERT INTO HISTORICO_DECISAO_GESTORA (OCORRENCIAID, VITIMAID, STATUS) VALUES (@o, @v, 'N')", "@o", id, "@v", vitimas(0))
        nav.Abre(pagina)
        nav.Clica("lnk_Encerramento")
        Assert.Contains("alert('DESCISÃO TÉCNICA NÃO FINALIZADA.')", nav.Html)
        ' The query selects only a non-null closing date, so a null result means the occurrence is
        ' still open.
        Assert.Null(Banco.Valor("SELECT OcorrenciaFinalDT FROM Ocorrencia WHERE OcorrenciaID = @o AND OcorrenciaFinalDT IS NOT NULL", "@o", id))
        Banco.Executa("UPDATE HISTORICO_DECISAO_GESTORA SET STATUS = 'F' WHERE OCORRENCIAID = @o", "@o", id)
        ' The same page is posted again once the decision is marked 'F'.
        nav.Clica("lnk_Encerramento")
        Assert.NotNull(Banco.Valor("SELECT OcorrenciaFinalDT FROM Ocorrencia WHERE OcorrenciaID = @o AND OcorrenciaFinalDT IS NOT NULL", "@o", id))
        Assert.Equal(0, CInt(Banco.Valor("SELECT COUNT(*) FROM PosicaoOcorrencias WHERE OcorrenciaID = @o AND DestinoDTHR IS NULL", "@o", id)))
        Assert.Equal(2, CInt(Banco.Valor("SELECT COUNT(*) FROM PosicaoOcorrencias WHERE OcorrenciaID = @o AND EncaminhamentoTP = 91", "@o", id)))
        ' "1/2" combines FINALIZADO of the response time with ATIVO of its single event row.
        Assert.Equal("1/2", CStr(Banco.Valor("SELECT CAST(r.FINALIZADO AS varchar) + '/' + CAST(i.ATIVO AS varchar) FROM TEMPO_RESPOSTA r JOIN TEMPO_RESP_ITENS i ON i.COD_TEMPO_RESP = r.COD_TEMPO_RESP WHERE r.COD_TEMPO_RESP = @t", "@t", tempo)))
    End Sub

    <Fact>
    Public Sub Encerramento_recusado_com_veiculo_e_por_nao_medico_e_aceito_depois()
        Dim id = Aberta()
        Dim vitima = Ocorrencias.CriaVitima(id, "M", 30)
        Dim medico = Operadores.Cria("MEDICO", 0), medicoID = Operadores.UltimoID
        ' A position 20 minutes old points to the doctor, which later makes the occurrence
        ' closable only by a doctor.
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, VitimaID, OrigemDTHR, OperadorOrigem, OperadorDestino, OperadorID, RegistroDT) VALUES (@o, @v, @d, 1, @m, 1, @d)",
                      "@o", id, "@v", vitima, "@d", Date.Now.AddMinutes(-20), "@m", medicoID)
        Ocorrencias.CriaEnvio(id, "USA")
        ' Each step changes one condition and checks the code returned. A pending request (0)
        ' gives "1"; with the request sent (1), "2"; with the return date set, "4" for TARM and
        ' "0" for the doctor.
        Banco.Executa("UPDATE FORMEQUIPE_SolicitacaoVeiculo SET StatusEnvio = 0 WHERE OcorrenciaID = @o", "@o", id)
        Assert.Equal("1", encerramento_validacao.Encerramento(id.ToString, "MEDICO"))
        Banco.Executa("UPDATE FORMEQUIPE_SolicitacaoVeiculo SET StatusEnvio = 1 WHERE OcorrenciaID = @o", "@o", id)
        Assert.Equal("2", encerramento_validacao.Encerramento(id.ToString, "MEDICO"))
        Banco.Executa("UPDATE OcorrenciaMovimentacao SET RetornoDestinoDT = GETDATE() WHERE OcorrenciaID = @o", "@o", id)
        ' A doctor held it: only a doctor may close it.
        Assert.Equal("4", encerramento_validacao.Encerramento(id.ToString, "TARM"))
        Assert.Equal("0", encerramento_validacao.Encerramento(id.ToString, "MEDICO"))

        ' Secondary of a primary that is itself secondary: the middle one's pending request counts.
        Dim meio = Aberta(), topo = Aberta()
        ' meio is the primary of id, and topo is the primary of meio, forming a two-level chain
        ' above the occurrence being closed.
        Banco.Executa("INSERT INTO RelacionaOcorrencias (OcorrenciaP, OcorrenciaS) VALUES (@m, @o), (@t, @m)", "@m", meio, "@o", id, "@t", topo)
        Ocorrencias.CriaEnvio(meio, "USA")
        Banco.Executa("UPDATE FORMEQUIPE_SolicitacaoVeiculo SET StatusEnvio = 0 WHERE OcorrenciaID = @m", "@m", meio)
        ' Only meio has a pending request (StatusEnvio 0), and closing id returns "7".
        Assert.Equal("7", encerramento_validacao.Encerramento(id.ToString, "MEDICO"))
    End Sub

    <Fact>
    Public Sub Relatorio_geral_da_ocorrencia_com_vitima()
        Dim dia = Ocorrencias.DiaLivre()
        Dim id = Ocorrencias.Cria(dia.AddHours(8))
        Ocorrencias.Completa(id)
        Dim vitima = Ocorrencias.CriaVitima(id, "F", 40)
        ' Neither the requester (Completa) nor the victim has a street type.
        Banco.Executa("UPDATE Vitimas SET Logradouro = 'DOS LIRIOS', Numero = '20' WHERE VitimaID = @v", "@v", vitima)
        Dim motivo = CStr(Banco.Valor("SELECT MotivoDS FROM Motivo m JOIN Ocorrencia o ON o.MotivoID = m.MotivoID WHERE o.OcorrenciaID = @id", "@id", id))
        ' Three support requests, each printed in a row of its own.
        Dim apoios = {"APOIO UM", "APOIO DOIS", "APOIO TRES"}
        For Each apoio In apoios
            ' CriaItem inserts the support type with exactly this description and returns its id,
            ' so each name can be looked for in the report.
            Banco.Executa("INSERT INTO ocorrencia_apoio_solicitado (APOIOCD, OcorrenciaID, REGISTROST, APOIODTHR) VALUES (@a, @id, 1, GETDATE())",
                          "@a", Ocorrencias.CriaItem("tb_apoio_solicitado", "APOIODS", apoio), "@id", id)
        Next

        Operadores.Entra(nav, apelido)
        nav.Abre("RelatGeral_Ocorrencia.aspx?OcorrenciaID=" & id)
        Assert.Equal(200, nav.Status)
        ' The opening date is formatted dd/MM/yyyy, as the report prints it; the three support
        ' names are checked along with the other texts.
        For Each texto In {"Nº Ocorrência: " & id, dia.AddHours(8).ToString("dd/MM/yyyy"), "SOLICITANTE TESTE", motivo, "DAS FLORES", "VITIMA TESTE", "DOS LIRIOS"}.Concat(apoios)
            Assert.Contains(texto, nav.Texto)
        Next
    End Sub

End Class
