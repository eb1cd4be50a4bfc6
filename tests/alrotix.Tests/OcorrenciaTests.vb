Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit
Imports alrotix

''' <summary>
''' The tools on one occurrence: compact record, vehicle release, queue repair and full report over
''' HTTP as an administrator of the test's own; the structured evaluation and the close through
''' the classes frm_Avaliacao_Estruturada calls (its occurrence comes from a page outside this part).
''' </summary>
Public Class OcorrenciaTests

    Private ReadOnly nav As New Navegador()
    Private ReadOnly apelido As String = Operadores.Cria("ADM", 1)
    Private ReadOnly adminID As Integer = Operadores.UltimoID

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("pt-BR")
    End Sub

    ''' <summary>An open occurrence of now with type, motive, address and requester.</summary>
    Private Shared Function Aberta() As Long
        Dim id = Ocorrencias.Cria(Date.Now.AddMinutes(-30), fechada:=False)
        Ocorrencias.Completa(id)
        Return id
    End Function

    <Fact>
    Public Sub Ficha_resumida_mostra_a_ocorrencia_e_a_vitima()
        Dim dia = Ocorrencias.DiaLivre()
        Dim id = Ocorrencias.Cria(dia.AddHours(8))
        Ocorrencias.Completa(id)
        Ocorrencias.CriaVitima(id, "F", 40)
        Dim motivo = CStr(Banco.Valor("SELECT MotivoDS FROM Motivo m JOIN Ocorrencia o ON o.MotivoID = m.MotivoID WHERE o.OcorrenciaID = @id", "@id", id))

        nav.Abre("ficha_ocorrenciaM.aspx?OcoCodId=" & id)
        Assert.Equal(200, nav.Status)
        Assert.Matches("id=""lbl_numOcorrencia""[^>]*>" & id & "<", nav.Html)
        For Each texto In {"SOLICITANTE TESTE", motivo, "DAS FLORES", "VITIMA TESTE"}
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
        Dim link = Regex.Match(nav.Html, "href=""(CancelaVeiculo\.aspx\?ocoId=" & id & "&amp;cancelVeicId=" & liberado & "&amp;vseq=1)""")
        Assert.True(link.Success, nav.Html)
        Assert.Contains("cancelVeicId=" & outro & "&amp;vseq=2", nav.Html)

        nav.Abre(WebUtility.HtmlDecode(link.Groups(1).Value))
        Assert.Contains("Veículo Liberado", nav.Texto)
        Assert.Equal("L", CStr(Banco.Valor("SELECT Status FROM Veiculos WHERE VeiculoID = @v", "@v", liberado)))
        Assert.Equal("3/55", CStr(Banco.Valor("SELECT CAST(StatusEnvio AS varchar) + '/' + CAST(CancelTP AS varchar) FROM FORMEQUIPE_SolicitacaoVeiculo WHERE OcorrenciaID = @o AND VeiculoSEQ = 1", "@o", id)))
        Assert.Equal(1, CInt(Banco.Valor("SELECT StatusEnvio FROM FORMEQUIPE_SolicitacaoVeiculo WHERE OcorrenciaID = @o AND VeiculoSEQ = 2", "@o", id)))

        nav.Clica("bt_voltar")
        Assert.EndsWith("CancelaVeiculo.aspx?ocoId=" & id, nav.Url)
        Assert.DoesNotContain("cancelVeicId=" & liberado & "&amp;", nav.Html)
        Assert.Contains("cancelVeicId=" & outro & "&amp;", nav.Html)
    End Sub

    <Fact>
    Public Sub Fila_do_medico_presa_e_corrigida()
        Dim id = Aberta()
        Dim medico = Operadores.Cria("MEDICO", 0), medicoID = Operadores.UltimoID
        Dim vitimas = {Ocorrencias.CriaVitima(id, "M", 30), Ocorrencias.CriaVitima(id, "F", 8)}
        ' Both victims read by the doctor and never forwarded: stuck.
        For Each vitima In vitimas
            Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, VitimaID, OrigemDTHR, LeituraDTHR, OperadorOrigem, OperadorDestino, OperadorID, RegistroDT) VALUES (@o, @v, @d, @d, 1, @m, @m, @d)",
                          "@o", id, "@v", vitima, "@d", Date.Now.AddMinutes(-20), "@m", medicoID)
        Next

        Operadores.Entra(nav, apelido)
        nav.Abre("CorrigeFila.aspx?ocoId=" & id)
        Assert.Contains("bt_fixFila_med", nav.Html)
        Assert.DoesNotContain("bt_fixFila_rad", nav.Html)
        nav.Clica("bt_fixFila_med")
        Assert.Contains("Fila Corrigida", nav.Texto)

        ' Each victim's stuck row closed (forwarded, 94) and each victim back in the queue.
        For Each vitima In vitimas
            Assert.Equal(94, CInt(Banco.Valor("SELECT EncaminhamentoTP FROM PosicaoOcorrencias WHERE OcorrenciaID = @o AND VitimaID = @v AND LeituraDTHR IS NOT NULL AND DestinoDTHR IS NOT NULL", "@o", id, "@v", vitima)))
            Assert.Equal(1, CInt(Banco.Valor("SELECT COUNT(*) FROM PosicaoOcorrencias WHERE OcorrenciaID = @o AND VitimaID = @v AND DestinoDTHR IS NULL AND LeituraDTHR IS NULL AND OperadorDestino = 94 AND OperadorOrigem = @m", "@o", id, "@v", vitima, "@m", medicoID)))
        Next
        nav.Abre("CorrigeFila.aspx?ocoId=" & id)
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
        Assert.Equal(0, CInt(Banco.Valor("SELECT StatusEnvio FROM FORMEQUIPE_SolicitacaoVeiculo WHERE OcorrenciaID = @o AND VeiculoSEQ = 1", "@o", id)))
        Assert.Equal(3, CInt(Banco.Valor("SELECT StatusEnvio FROM FORMEQUIPE_SolicitacaoVeiculo WHERE OcorrenciaID = @o AND VeiculoSEQ = 2", "@o", id)))
    End Sub

    <Fact>
    Public Sub Avaliacao_gravada_na_ficha_seguinte_e_listada()
        Dim id = Aberta()
        Dim vitima = Ocorrencias.CriaVitima(id, "M", 30)
        Dim alternativa = New Random().Next(900000, 999999)
        Banco.Executa("DELETE FROM QUEST_ALTERNATIVA WHERE ALTERNATIVAID = @a INSERT INTO QUEST_ALTERNATIVA (ALTERNATIVAID, ALTERNATIVADS, QUESTIONARIOID, PERGUNTAID, ALTERNATIVAST, ALTERNATIVASQ) VALUES (@a, 'CONSCIENTE TESTE', 36, 202, 1, 1) " &
                      "INSERT INTO FichaOcorrenciaVitima (OcorrenciaID, VitimaID, FichaDistancia, FichaLocal, FichaTransporte) VALUES (@o, @v, 1, 1, 1)",
                      "@a", alternativa, "@o", id, "@v", vitima)

        ' As lnk_confirma_Click: the ficha number of the type (2, on site), its counter moved on,
        ' then one answer per question (a scene alternative and a vital sign shown here).
        Dim ficha = avaliacao.busca_fichaNM(vitima.ToString, id.ToString).Rows(0)("FichaLocal").ToString
        avaliacao.atualiza_ficha("FichaLocal", ficha, id.ToString, vitima.ToString)
        avaliacao.registra_avaliacao(id.ToString, vitima.ToString, "36", "2", "45", "202", alternativa.ToString, "null", adminID.ToString, ficha)
        avaliacao.registra_avaliacao(id.ToString, vitima.ToString, "36", "2", "46", "208", "0", "88", adminID.ToString, ficha)

        Assert.Equal(2, CInt(Banco.Valor("SELECT FichaLocal FROM FichaOcorrenciaVitima WHERE OcorrenciaID = @o AND VitimaID = @v", "@o", id, "@v", vitima)))
        Assert.Equal(2, CInt(Banco.Valor("SELECT COUNT(*) FROM QuestionarioRespostas WHERE OcorrenciaID = @o", "@o", id)))
        ' As CarregaGrid lists it: one ficha of type 2, with its answers.
        Dim fichas = avaliacao.seleciona_ficha_questionario(id.ToString, vitima.ToString)
        Assert.Equal(1, fichas.Rows.Count)
        Assert.Equal("1/2", fichas.Rows(0)("FichaNM").ToString & "/" & fichas.Rows(0)("TPAMBIENTEID").ToString)
        Assert.Equal("CONSCIENTE TESTE", avaliacao.seleciona_resposta(id.ToString, vitima.ToString, "1", "202", "2").Rows(0)("ALTERNATIVADS").ToString)
        Assert.Equal("88", avaliacao.seleciona_resposta(id.ToString, vitima.ToString, "1", "208", "2").Rows(0)("PERGUNTATX").ToString)
    End Sub

    <Fact>
    Public Sub Encerramento_recusado_com_veiculo_e_por_nao_medico_e_aceito_depois()
        Dim id = Aberta()
        Dim vitima = Ocorrencias.CriaVitima(id, "M", 30)
        Dim medico = Operadores.Cria("MEDICO", 0), medicoID = Operadores.UltimoID
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, VitimaID, OrigemDTHR, OperadorOrigem, OperadorDestino, OperadorID, RegistroDT) VALUES (@o, @v, @d, 1, @m, 1, @d)",
                      "@o", id, "@v", vitima, "@d", Date.Now.AddMinutes(-20), "@m", medicoID)
        ' Response times: the highest event reached is 7.
        Dim tempo = CInt(Banco.Valor("INSERT INTO TEMPO_RESPOSTA (OCORRENCIA_ID, DT_INICIO, FINALIZADO, ATIVO) VALUES (@o, GETDATE(), 0, 0) SELECT SCOPE_IDENTITY()", "@o", id))
        Banco.Executa("INSERT INTO TEMPO_RESP_ITENS (COD_EVENTO_INICIO, COD_EVENTO_FIM, DT_INICIO_EVENTO, DT_FINAL_EVENTO, COD_TEMPO_RESP) VALUES (6, 7, GETDATE(), GETDATE(), @t)", "@t", tempo)

        Ocorrencias.CriaEnvio(id, "USA")
        Banco.Executa("UPDATE FORMEQUIPE_SolicitacaoVeiculo SET StatusEnvio = 0 WHERE OcorrenciaID = @o", "@o", id)
        Assert.Equal("1", encerramento_validacao.Encerramento(id.ToString, "MEDICO"))
        Banco.Executa("UPDATE FORMEQUIPE_SolicitacaoVeiculo SET StatusEnvio = 1 WHERE OcorrenciaID = @o", "@o", id)
        Assert.Equal("2", encerramento_validacao.Encerramento(id.ToString, "MEDICO"))
        Banco.Executa("UPDATE OcorrenciaMovimentacao SET RetornoDestinoDT = GETDATE() WHERE OcorrenciaID = @o", "@o", id)
        ' A doctor held it: only a doctor may close it.
        Assert.Equal("4", encerramento_validacao.Encerramento(id.ToString, "TARM"))
        Assert.Equal("0", encerramento_validacao.Encerramento(id.ToString, "MEDICO"))

        ' As lnk_Encerramento_Click on 0.
        ocorrencia.Atualiza_PosicaoOcorrencia(id.ToString, medicoID.ToString, "", 0, 91, "Encerramento")
        Dim info = ocorrencia.Seleciona_Info_Ocorrencia(id.ToString)
        ocorrencia.Estatistica_Telefone(id.ToString, medicoID.ToString, info.Rows(0)("telefoneDDD"), info.Rows(0)("telefoneNM"), info.Rows(0)("LigacaoTPID"))
        ocorrencia.registraTempoResposta(id, medicoID, 0, Date.Now, 0, 2)

        Assert.NotNull(Banco.Valor("SELECT OcorrenciaFinalDT FROM Ocorrencia WHERE OcorrenciaID = @o AND OcorrenciaFinalDT IS NOT NULL", "@o", id))
        Assert.Equal(91, CInt(Banco.Valor("SELECT EncaminhamentoTP FROM PosicaoOcorrencias WHERE OcorrenciaID = @o AND DestinoDTHR IS NOT NULL", "@o", id)))
        Assert.Equal("1/2", CStr(Banco.Valor("SELECT CAST(r.FINALIZADO AS varchar) + '/' + CAST(i.ATIVO AS varchar) FROM TEMPO_RESPOSTA r JOIN TEMPO_RESP_ITENS i ON i.COD_TEMPO_RESP = r.COD_TEMPO_RESP WHERE r.COD_TEMPO_RESP = @t", "@t", tempo)))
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

        Operadores.Entra(nav, apelido)
        nav.Abre("RelatGeral_Ocorrencia.aspx?OcorrenciaID=" & id)
        Assert.Equal(200, nav.Status)
        For Each texto In {"Nº Ocorrência: " & id, dia.AddHours(8).ToString("dd/MM/yyyy"), "SOLICITANTE TESTE", motivo, "DAS FLORES", "VITIMA TESTE", "DOS LIRIOS"}
            Assert.Contains(texto, nav.Texto)
        Next
    End Sub

End Class
