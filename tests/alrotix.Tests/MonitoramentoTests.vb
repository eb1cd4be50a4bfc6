Imports Xunit

''' <summary>
''' The monitoring module, the operations search and the occurrence record, over HTTP as a monitor
''' operator (MNTDOR) would use them.
''' </summary>
Public Class MonitoramentoTests

    ''' <summary>
    ''' Each test gets its own browser and a new MNTDOR operator. The id is read after the nickname
    ''' field, so field order matters.
    ''' </summary>
    Private ReadOnly nav As New Navegador()
    Private ReadOnly apelido As String = Operadores.Cria("MNTDOR", 0)
    Private ReadOnly operadorID As Integer = Operadores.UltimoID

    <Fact>
    Public Sub Monitor_lista_as_fechadas_da_origem_e_do_periodo_e_pagina()
        ' DiaLivre gives a day for the occurrences of this test.
        Dim dia = Ocorrencias.DiaLivre()
        Dim origem = Ocorrencias.CriaItem("OrigemOco", "OrigemOcoDS")
        Dim ids As New List(Of Long)
        ' Twelve closed occurrences one minute apart with the same origin give a known order
        ' across two pages.
        For i = 1 To 12
            Dim id = Ocorrencias.Cria(dia.AddMinutes(i))
            Banco.Executa("UPDATE Ocorrencia SET OrigemOcoCOD = @o WHERE OcorrenciaID = @id", "@o", origem, "@id", id)
            ids.Add(id)
        Next
        ' An open occurrence of the same origin and a closed one of another origin, both on that
        ' day, must stay out of the results.
        Dim aberta = Ocorrencias.Cria(dia.AddHours(2), fechada:=False)
        Banco.Executa("UPDATE Ocorrencia SET OrigemOcoCOD = @o WHERE OcorrenciaID = @id", "@o", origem, "@id", aberta)
        Dim outra = Ocorrencias.Cria(dia.AddHours(3))

        Operadores.Entra(nav, apelido)
        Dim data = dia.ToString("dd/MM/yyyy")
        nav.Clica("btPesquisa", Navegador.Campos("orig_list", origem.ToString, "txt_dtInicio", data, "txt_dtFinal", data))
        Dim pagina1 = nav.Html
        ' The grid page change is sent as a postback with the argument "Page$2".
        nav.Clica("Listar_GridView", argumento:="Page$2")
        Dim pagina2 = nav.Html

        ' Newest first, ten a page: the last two (the oldest) are on page 2.
        Assert.Contains(ids(11).ToString, pagina1)
        ' Page 1 holds the ten newest, ids(11) down to ids(2), so ids(1) must not be there.
        Assert.DoesNotContain(ids(1).ToString, pagina1)
        Assert.Contains(ids(0).ToString, pagina2)
        Assert.Contains(ids(1).ToString, pagina2)
        Assert.DoesNotContain(ids(11).ToString, pagina2)
        For Each html In {pagina1, pagina2}
            Assert.DoesNotContain(aberta.ToString, html)
            Assert.DoesNotContain(outra.ToString, html)
        Next
        ' A new search from page 2 starts on page 1.
        nav.Clica("btPesquisa", Navegador.Campos("orig_list", origem.ToString, "txt_dtInicio", data, "txt_dtFinal", data))
        Assert.Contains(ids(11).ToString, nav.Html)
    End Sub

    <Fact>
    Public Sub Default_abre_o_monitor_do_operador_da_sessao_e_os_demais_vao_ao_login()
        Operadores.Entra(nav, apelido)
        ' With the session in place, Default sends the operator to the monitor.
        nav.Abre("Monitoramento/Default.aspx?operadorID1=" & operadorID)
        Assert.EndsWith("/Monitoramento/monitor.aspx", nav.Url)
        Dim outro As New Navegador()
        ' A browser that never signed in is sent to login, with or without an operator id and even
        ' when it goes straight to monitor.aspx.
        outro.Abre("Monitoramento/Default.aspx")
        Assert.EndsWith("/login.aspx", outro.Url, StringComparison.OrdinalIgnoreCase)
        ' An operator id alone, without signing in, is no session.
        outro.Abre("Monitoramento/Default.aspx?operadorID1=" & operadorID)
        Assert.EndsWith("/login.aspx", outro.Url, StringComparison.OrdinalIgnoreCase)
        outro.Abre("Monitoramento/monitor.aspx")
        Assert.EndsWith("/login.aspx", outro.Url, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub Troca_de_senha_confere_a_atual_e_o_tamanho()
        Operadores.Entra(nav, apelido)
        nav.Abre("Monitoramento/Alterar_Senha.aspx")
        ' A wrong current password is refused before the new one is checked.
        nav.Clica("bt_salvar", Navegador.Campos("tx_senha", "errada", "tx_novaSenha1", "nova123", "tx_novaSenha2", "nova123"))
        Assert.Contains("Senha Incorreta", nav.Html)
        ' "abc" has three characters, under the minimum of five.
        nav.Clica("bt_salvar", Navegador.Campos("tx_senha", Operadores.Senha, "tx_novaSenha1", "abc", "tx_novaSenha2", "abc"))
        Assert.Contains("no mínimo 5 caracteres", nav.Html)
        nav.Clica("bt_salvar", Navegador.Campos("tx_senha", Operadores.Senha, "tx_novaSenha1", "nova123", "tx_novaSenha2", "nova123"))
        Assert.Contains("Senha alterada com Sucesso", nav.Html)

        Dim outro As New Navegador()
        ' Only the new password is tried in a fresh browser, and it must reach the monitor.
        Operadores.Entra(outro, apelido, "nova123")
        Assert.EndsWith("/Monitoramento/monitor.aspx", outro.Url)
    End Sub

    <Fact>
    Public Sub Relatorio_mostra_os_cinco_resumos_do_periodo_e_exporta()
        Dim dia = Ocorrencias.DiaLivre()
        Dim id = Ocorrencias.Cria(dia.AddHours(8))
        ' A 40-year-old female victim and a USA dispatch fill the age, sex and vehicle summaries
        ' checked below.
        Ocorrencias.CriaVitima(id, "F", 40)
        Ocorrencias.CriaEnvio(id, "USA")

        Operadores.Entra(nav, apelido)
        Dim data = dia.ToString("dd/MM/yyyy")
        nav.Clica("btnPesquisaRel", Navegador.Campos("txt_dtInicio_rel", data, "txt_dtFinal_rel", data))
        Assert.EndsWith("/Monitoramento/relatorio.aspx", nav.Url)
        For Each texto In {"UNIDADE DE SUPORTE AVANÇADO", "30 A 59 ANOS", "FEMININO", "TOTAL", data}
            Assert.Contains(texto, nav.Texto)
        Next
        ' Five elements with class negrito are expected, one per summary.
        Assert.Equal(5, System.Text.RegularExpressions.Regex.Matches(nav.Html, "class=""negrito""").Count)

        ' The export must answer as an attachment of type application/vnd.ms-excel whose body is
        ' an HTML table.
        nav.Clica("btnExportar")
        Assert.Contains("attachment", nav.Cabecalhos("content-disposition"))
        Assert.Contains("application/vnd.ms-excel", nav.Cabecalhos("content-type"))
        Assert.Contains("<table", nav.Html)
    End Sub

    <Fact>
    Public Sub Pesquisa_de_operacao_lista_e_abre_a_ficha()
        Dim dia = Ocorrencias.DiaLivre()
        ' A random eight-digit phone makes the phone search match this occurrence.
        Dim telefone = New Random().Next(10000000, 99999999).ToString
        Dim id = Ocorrencias.Cria(dia.AddHours(8), telefone:=telefone)
        Ocorrencias.Completa(id)
        Ocorrencias.CriaVitima(id, "M", 30)

        Operadores.Entra(nav, apelido)
        nav.Abre("pesquisa-ocorrencia-operacao.aspx?operadorID1=" & operadorID)
        ' The search form takes the start and end dates as separate day, month and year fields.
        nav.Clica("lnk_pesquisa", Navegador.Campos("txt_Ini_Dia", dia.Day.ToString, "txt_Ini_Mes", dia.Month.ToString, "txt_Ini_Ano", dia.Year.ToString,
                                         "txt_Fim_Dia", dia.Day.ToString, "txt_Fim_Mes", dia.Month.ToString, "txt_Fim_Ano", dia.Year.ToString,
                                         "txt_telefoneDDD", "11", "txt_telefoneNM", telefone))
        Assert.Contains("ficha-ocorrencia.aspx?ocorrenciaID=" & id, nav.Html)

        nav.Abre("ficha-ocorrencia.aspx?ocorrenciaID=" & id)
        Assert.Contains(id.ToString, nav.Html)
        Assert.Contains("SOLICITANTE TESTE", nav.Texto)
        ' The record shows the nickname of the operator who opened it.
        Assert.Contains(apelido, nav.Html)
    End Sub

End Class
