Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The reports area (Relatorios.Master, R1 to R10), over HTTP as an administrator. Each report test
''' has a municipality of its own, emptied of the rows a previous run left, so the counts of its
''' rows can be read exactly in the default view (current year or half-year) and in a search.
''' </summary>
Public Class RelatoriosTests

    Private ReadOnly nav As New Navegador()
    Private Shared ReadOnly ano As Integer = Date.Now.Year
    ' A month of the current half-year (the R6/R7 default) other than the present one, where the
    ' rows that other tests stamp with the present time don't fall.
    Private Shared ReadOnly mes As Integer = If(Date.Now.Month < 7, 1, 7) + If(Date.Now.Month = 1 OrElse Date.Now.Month = 7, 1, 0)
    Private Shared ReadOnly dia As Date = New Date(ano, mes, 10)
    Private Shared ReadOnly meses() As String = {"JAN", "FEV", "MAR", "ABR", "MAI", "JUN", "JUL", "AGO", "SET", "OUT", "NOV", "DEZ"}

    Public Sub New()
        Operadores.Entra(nav, Operadores.Cria("ADM", 1))
    End Sub

    ''' <summary>
    ''' The test's own municipality (code 99000nn, in no real state so the state lists don't show it),
    ''' emptied of the rows a previous run of the test left.
    ''' </summary>
    Private Shared Function Municipio(n As Integer) As Integer
        Dim cod = 9900000 + n
        Banco.Executa("IF NOT EXISTS (SELECT 1 FROM TBS_Municipios_IBGE WHERE Cod_Municipio = @c) INSERT INTO TBS_Municipios_IBGE (Cod_Municipio, Municipio, UF, RegAtivo) VALUES (@c, @n, 99, 1)",
                      "@c", cod, "@n", "TESTE RELATORIO " & n)
        For Each tabela In {"Vitimas", "OcorrenciaMovimentacao", "FORMEQUIPE_OcorrenciaVeiculoProfissional", "FORMEQUIPE_SolicitacaoVeiculo"}
            Banco.Executa("DELETE FROM " & tabela & " WHERE OcorrenciaID IN (SELECT OcorrenciaID FROM Ocorrencia WHERE MunicipioID = @c)", "@c", cod)
        Next
        Banco.Executa("DELETE FROM TEMPO_RESP_ITENS WHERE COD_TEMPO_RESP IN (SELECT COD_TEMPO_RESP FROM TEMPO_RESPOSTA WHERE OCORRENCIA_ID IN (SELECT OcorrenciaID FROM Ocorrencia WHERE MunicipioID = @c))", "@c", cod)
        Banco.Executa("DELETE FROM TEMPO_RESPOSTA WHERE OCORRENCIA_ID IN (SELECT OcorrenciaID FROM Ocorrencia WHERE MunicipioID = @c)", "@c", cod)
        Banco.Executa("DELETE FROM Ocorrencia WHERE MunicipioID = @c", "@c", cod)
        Return cod
    End Function

    ''' <summary>
    ''' Response-time events of an occurrence: TARM opening at t0 to the queue one minute later,
    ''' and the team's trip ending at the scene (event 8) the given seconds after t0.
    ''' </summary>
    Private Shared Sub CriaTempo(ocorrenciaID As Long, t0 As Date, segundosAteLocal As Integer)
        Dim cod = CInt(Banco.Valor("INSERT INTO TEMPO_RESPOSTA (DT_INICIO, DT_FIM, FINALIZADO, OCORRENCIA_ID, ATIVO) VALUES (@t0, @t8, 1, @id, 1) SELECT SCOPE_IDENTITY()",
                                   "@t0", t0, "@t8", t0.AddSeconds(segundosAteLocal), "@id", ocorrenciaID))
        Banco.Executa("INSERT INTO TEMPO_RESP_ITENS (COD_EVENTO_INICIO, COD_EVENTO_FIM, DT_INICIO_EVENTO, DT_FINAL_EVENTO, COD_TEMPO_RESP, ATIVO) VALUES (1, 2, @t0, @t1, @cod, 2) " &
                      "INSERT INTO TEMPO_RESP_ITENS (COD_EVENTO_INICIO, COD_EVENTO_FIM, DT_INICIO_EVENTO, DT_FINAL_EVENTO, COD_TEMPO_RESP, ATIVO) VALUES (7, 8, @t1, @t8, @cod, 2)",
                      "@t0", t0, "@t1", t0.AddMinutes(1), "@t8", t0.AddSeconds(segundosAteLocal), "@cod", cod)
    End Sub

    ''' <summary>The rows of the report grid (header first), each as its cells' text.</summary>
    Private Shared Function Grade(html As String) As List(Of String())
        Dim tabela = Regex.Match(html, "id=""[^""]*GridRel""[^>]*>(.*?)</table>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(tabela, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).
            Select(Function(tr) Regex.Matches(tr.Groups(1).Value, "<t[dh][^>]*>(.*?)</t[dh]>", RegexOptions.Singleline).Cast(Of Match).
                Select(Function(td) WebUtility.HtmlDecode(Regex.Replace(td.Groups(1).Value, "<[^>]*>", "")).Trim()).ToArray()).ToList()
    End Function

    ''' <summary>The first grid row with a cell of that text, or an empty row.</summary>
    Private Shared Function LinhaDe(html As String, rotulo As String) As String()
        Return If(Grade(html).FirstOrDefault(Function(l) l.Contains(rotulo)), New String() {})
    End Function

    ''' <summary>The last cell (TOTAL column) of the row, 0 when the row is missing.</summary>
    Private Shared Function Total(html As String, rotulo As String) As Integer
        Dim l = LinhaDe(html, rotulo)
        Return If(l.Length = 0, 0, CInt(l.Last))
    End Function

    Private Shared Sub TotalEmNegrito(html As String, valor As Integer)
        Dim ultima = Grade(html).Last
        Assert.Equal("TOTAL", ultima.First(Function(c) c <> ""))
        Assert.Equal(valor.ToString, ultima.Last)
        Assert.Matches("<tr class=""negrito""[^>]*>\s*(<td[^>]*>(&nbsp;)?</td>\s*)*<td[^>]*>TOTAL</td>", html)
    End Sub

    Private Sub Exporta(ParamArray textos() As String)
        nav.Clica("btnExportExcel")
        Assert.Contains("attachment", nav.Cabecalhos("content-disposition"))
        Assert.Contains("application/vnd.ms-excel", nav.Cabecalhos("content-type"))
        Assert.Contains("Emitido em", nav.Html)
        Assert.Matches("<table[^>]*>", nav.Html)
        For Each t In textos
            Assert.Contains(t, nav.Html)
        Next
    End Sub

    ''' <summary>Picks dates, then the municipality, as a user does (a date change reloads the lists).</summary>
    Private Sub Filtra(de As Date, ate As Date, municipio As Integer)
        nav.Muda("tx_dtInicial", de.ToString("dd/MM/yyyy"))
        nav.Muda("tx_dtFinal", ate.ToString("dd/MM/yyyy"))
        nav.Clica("bt_insere_municipio", Navegador.Campos("box_municipio", municipio.ToString))
        Assert.Matches("<option value=""" & municipio & """>TESTE RELATORIO", nav.Html)
    End Sub

    <Fact>
    Public Sub Quadro_tem_menu_e_sair_e_recusa_quem_nao_e_administrador()
        Assert.Contains("href=""../R1ChamadasRecebidas.aspx""", nav.Html)
        nav.Abre("R1ChamadasRecebidas.aspx")
        For Each pagina In {"R1ChamadasRecebidas.aspx", "r2ChamadasTipo.aspx", "R3EnvioVeiculos.aspx?RelTP=R3", "R3EnvioVeiculos.aspx?RelTP=R4",
                            "R3EnvioVeiculos.aspx?RelTP=R5", "R6TempoResposta.aspx", "R7TempoRespostaDetalhado.aspx",
                            "R8TempoRespostaOcorrencia.aspx", "R9HistoricoIngresso.aspx", "R10Motivo.aspx"}
            Assert.Contains("href=""" & pagina & """", nav.Html)
        Next
        nav.Clica("lnk_sair")
        Assert.EndsWith("/login.aspx", nav.Url, StringComparison.OrdinalIgnoreCase)
        nav.Abre("R9HistoricoIngresso.aspx")
        Assert.EndsWith("/login.aspx", nav.Url, StringComparison.OrdinalIgnoreCase)

        ' A session that a later sign-in of the same operator replaced is refused on a postback too.
        Dim apelido = Operadores.Cria("ADM", 1), depois As New Navegador()
        Operadores.Entra(nav, apelido)
        nav.Abre("R9HistoricoIngresso.aspx")
        Operadores.Entra(depois, apelido)
        nav.Clica("bt_pesquisar")
        Assert.EndsWith("/login.aspx", nav.Url, StringComparison.OrdinalIgnoreCase)

        ' A monitor is sent to the login page, which hands a signed-in user back to his own module.
        Dim monitor As New Navegador()
        Operadores.Entra(monitor, Operadores.Cria("MNTDOR", 0))
        monitor.Abre("R1ChamadasRecebidas.aspx")
        Assert.EndsWith("/Monitoramento/monitor.aspx", monitor.Url)
        Assert.DoesNotContain("GridRel", monitor.Html)
    End Sub

    <Fact>
    Public Sub R1_conta_as_chamadas_do_municipio_por_mes_e_por_dia_e_exporta()
        Dim mun = Municipio(1)
        Ocorrencias.Cria(dia.AddHours(8), municipioID:=mun)
        Ocorrencias.Cria(dia.AddHours(9), municipioID:=mun)
        Ocorrencias.Cria(dia.AddDays(1).AddHours(9), municipioID:=mun)
        Ocorrencias.Cria(dia.AddHours(10), fechada:=False, municipioID:=mun)

        ' Default view: the current year, one column a month.
        nav.Abre("R1ChamadasRecebidas.aspx")
        Dim linha = LinhaDe(nav.Html, "TESTE RELATORIO 1")
        Assert.Equal("3", linha(mes))
        Assert.Equal("3", linha.Last)
        Assert.Equal("TOTAL", Grade(nav.Html).Last.First)
        ' Removing all with no dates gives every municipality back to the list.
        nav.Clica("bt_todos_municipio")
        nav.Clica("bt_nenhum_municipio")
        Assert.Contains("<option value=""" & mun & """>TESTE RELATORIO 1", nav.Html)

        ' Search of three days for the municipality: one column a day.
        Filtra(dia, dia.AddDays(2), mun)
        nav.Clica("bt_pesquisar")
        Assert.Equal({"MUNICÍPIO", "10", "11", "12", "TOTAL"}, Grade(nav.Html)(0))
        Assert.Equal({"TESTE RELATORIO 1", "2", "1", "0", "3"}, LinhaDe(nav.Html, "TESTE RELATORIO 1"))
        TotalEmNegrito(nav.Html, 3)

        ' Under a year, from a month to the same month of the next year: each counts its own year.
        Filtra(New Date(ano - 1, mes, 15), dia, mun)
        nav.Clica("bt_pesquisar")
        linha = LinhaDe(nav.Html, "TESTE RELATORIO 1")
        Assert.Equal({"0", "2", "2"}, {linha(1), linha(13), linha(14)})

        Exporta("TESTE RELATORIO 1", ">TOTAL<")
        Assert.DoesNotContain("zTOTAL", nav.Html)
    End Sub

    <Fact>
    Public Sub R2_conta_as_chamadas_por_tipo()
        Dim mun = Municipio(2)
        Dim antes = Total(nav.Abre("r2ChamadasTipo.aspx"), "CHAMADA DE TESTE")
        Ocorrencias.Cria(dia.AddHours(8), ligacaoTP:=11, municipioID:=mun)
        Ocorrencias.Cria(dia.AddHours(9), ligacaoTP:=20, municipioID:=mun)
        Ocorrencias.Cria(dia.AddHours(10), ligacaoTP:=2, municipioID:=mun)
        Ocorrencias.Cria(dia.AddHours(11), ligacaoTP:=19, municipioID:=mun)

        ' Default view: "Outros" of the current year, by call type.
        nav.Abre("r2ChamadasTipo.aspx")
        Assert.Equal(antes + 1, Total(nav.Html, "CHAMADA DE TESTE"))
        Assert.Equal("TOTAL", Grade(nav.Html).Last.First)

        Filtra(dia, dia, mun)
        nav.Clica("bt_pesquisar", Navegador.Campos("DropDownListTipo", "1"))
        Assert.Equal(2, Total(nav.Html, "Solicitação de Envio de Unidade Móvel"))
        Assert.Equal(1, Total(nav.Html, "Atendimento - TROTE"))
        Assert.Equal(1, Total(nav.Html, "Outros"))
        TotalEmNegrito(nav.Html, 4)
    End Sub

    <Fact>
    Public Sub R3_R4_contam_os_envios_por_tipo_de_veiculo()
        Dim mun = Municipio(3)
        Dim antes = nav.Abre("R3EnvioVeiculos.aspx?RelTP=R3")
        Dim preHospitalar = Ocorrencias.Cria(dia.AddHours(8), ligacaoTP:=11, municipioID:=mun)
        Dim helicoptero = Ocorrencias.CriaEnvio(preHospitalar, "HEL")
        Ocorrencias.CriaEnvio(preHospitalar, "HEL", 2)
        Dim interHospitalar = Ocorrencias.Cria(dia.AddHours(9), ligacaoTP:=14, municipioID:=mun)
        Dim moto = Ocorrencias.CriaEnvio(interHospitalar, "MOT")
        Banco.Executa("UPDATE OcorrenciaMovimentacao SET SaidaBaseDT = EnvioEquipeDT WHERE OcorrenciaID IN (@a, @b)", "@a", preHospitalar, "@b", interHospitalar)

        ' Default view (R3, current year, all municipalities): one row a vehicle type.
        nav.Abre("R3EnvioVeiculos.aspx?RelTP=R3")
        Assert.Equal(Total(antes, "HEL") + 2, Total(nav.Html, "HEL"))
        Assert.Equal(Total(antes, "MOTO") + 1, Total(nav.Html, "MOTO"))
        Assert.Equal("TOTAL", Grade(nav.Html).Last.First)

        ' R4 (pre-hospital calls only) for the municipality: one row a vehicle, no motorcycle.
        nav.Abre("R3EnvioVeiculos.aspx?RelTP=R4")
        Assert.Contains("Pré Hospitalar", nav.Html)
        Filtra(dia, dia, mun)
        nav.Clica("bt_pesquisar")
        Dim unidade = CStr(Banco.Valor("SELECT VeiculoDS FROM Veiculos WHERE VeiculoID = @v", "@v", helicoptero))
        Assert.Equal(1, Total(nav.Html, unidade))
        Assert.Equal(0, Total(nav.Html, CStr(Banco.Valor("SELECT VeiculoDS FROM Veiculos WHERE VeiculoID = @v", "@v", moto))))
        Assert.Equal(4, Grade(nav.Html).Count)
        TotalEmNegrito(nav.Html, 2)
        Assert.Contains("RelTP=R4", nav.Url)
    End Sub

    <Fact>
    Public Sub R6_mostra_quantidade_e_tempo_medio_ate_o_local_e_exporta()
        Dim mun = Municipio(6)
        Dim coluna = 2 * (mes - If(mes < 7, 1, 7)) ' Qtd column of the month in the default half-year
        Dim antes = Grade(nav.Abre("R6TempoResposta.aspx"))(2)(coluna)
        ' 170 s and 190 s: a mean of 3m00s, where averaging minutes and seconds apart gives 2m30s.
        CriaTempo(Ocorrencias.Cria(dia.AddHours(8), municipioID:=mun), dia.AddHours(8), 170)
        CriaTempo(Ocorrencias.Cria(dia.AddHours(9), municipioID:=mun), dia.AddHours(9), 190)

        ' Default view: the half-year, one Qtd/Tempo pair a month, all municipalities.
        nav.Abre("R6TempoResposta.aspx")
        Assert.Contains(">" & meses(mes - 1) & "<", nav.Html)
        Assert.Equal(CInt("0" & antes) + 2, CInt(Grade(nav.Html)(2)(coluna)))

        ' Fifteen days from the last four of the month before, for the municipality: the days
        ' go on into the month, and day 10 (the 14th column) holds both.
        nav.Muda("tx_dtInicial", New Date(ano, mes, 1).AddDays(-4).ToString("dd/MM/yyyy"))
        nav.Clica("bt_pesquisar", Navegador.Campos("rd_dateType", "dia", "dd_municipio", mun.ToString))
        Dim valores = Grade(nav.Html)(2)
        Assert.Equal(30, valores.Length)
        Assert.Equal({"2", "3m00s"}, valores.Skip(26).Take(2).ToArray())
        Assert.Equal("", valores(24))
        ' The quoted list the other reports take counts the same.
        Using rd = Classes.Relatorio.celReader(dia.Day, dia.Month, dia, dia.AddDays(1), 1, 8, "'" & mun & "'", False)
            rd.Read()
            Assert.Equal(2, CInt(rd("Qtd")))
        End Using
        ' By month, one Qtd/Tempo pair for a single month and four for October to January.
        Assert.Equal(2, Classes.Relatorio.TempoResposta(1, dia, dia, "0", True).Columns.Count)
        Assert.Equal(8, Classes.Relatorio.TempoResposta(1, New Date(ano, 10, 1), New Date(ano + 1, 1, 31), "0", True).Columns.Count)

        Exporta("10_Qt", "10_T", "3m00s")
    End Sub

    <Fact>
    Public Sub R7_detalha_as_etapas_e_volta_a_todos_apos_mudar_as_datas()
        Dim mun = Municipio(7)
        Dim coluna = 1 + 2 * (mes - If(mes < 7, 1, 7))
        Dim antes = LinhaDe(nav.Abre("R7TempoRespostaDetalhado.aspx"), "TR Chegada Local")(coluna)
        Dim segundo = New Date(ano, mes, 2)
        CriaTempo(Ocorrencias.Cria(segundo.AddHours(8), municipioID:=mun), segundo.AddHours(8), 170)
        CriaTempo(Ocorrencias.Cria(segundo.AddHours(9), municipioID:=mun), segundo.AddHours(9), 190)

        nav.Abre("R7TempoRespostaDetalhado.aspx")
        Assert.Equal(CInt("0" & antes) + 2, CInt(LinhaDe(nav.Html, "TR Chegada Local")(coluna)))

        ' A date change reloads the municipalities and keeps "TODOS" chosen.
        nav.Muda("tx_dtInicial", New Date(ano, mes, 1).AddDays(-4).ToString("dd/MM/yyyy"))
        nav.Muda("tx_dtFinal", New Date(ano, mes, 15).ToString("dd/MM/yyyy"))
        Assert.Matches("<option selected=""selected"" value=""0"">TODOS</option>", nav.Html)
        Assert.Contains("<option value=""" & mun & """>", nav.Html)

        ' Fifteen days from the last four of the month before: day 2 of the month is the 6th column.
        nav.Clica("bt_pesquisar", Navegador.Campos("rd_dateType", "dia", "dd_municipio", mun.ToString))
        Assert.Equal(31, LinhaDe(nav.Html, "TR TARM").Length)
        Assert.Equal({"2", "1m00s"}, LinhaDe(nav.Html, "TR TARM").Skip(11).Take(2).ToArray())
        Assert.Equal({"2", "3m00s"}, LinhaDe(nav.Html, "TR Chegada Local").Skip(11).Take(2).ToArray())
        Assert.Equal({"", ""}, LinhaDe(nav.Html, "TR Chegada Destino").Skip(11).Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub R8_lista_a_linha_do_tempo_de_cada_ocorrencia()
        Dim mun = Municipio(8)
        Dim t0 = Date.Today.AddDays(-3).AddHours(8)
        Dim id = Ocorrencias.Cria(t0, municipioID:=mun)
        CriaTempo(id, t0, 360)
        Dim outra = Ocorrencias.Cria(t0.AddHours(1), municipioID:=mun)
        CriaTempo(outra, t0.AddHours(1), 300)

        ' Default view: the last thirty days, newest occurrence first.
        nav.Abre("R8TempoRespostaOcorrencia.aspx")
        Assert.Contains(t0.ToString("dd/MM/yyyy HH:mm:ss"), String.Join("|", LinhaDe(nav.Html, id.ToString)))

        ' The end of the number, the days and the municipality find that one occurrence.
        nav.Muda("tx_dtInicial", t0.ToString("dd/MM/yyyy"))
        nav.Muda("tx_dtFinal", t0.ToString("dd/MM/yyyy"))
        nav.Clica("bt_pesquisar", Navegador.Campos("tx_ocorencia", id.ToString.Substring(6), "dd_municipio", mun.ToString))
        Dim linhas = Grade(nav.Html)
        Assert.Equal(2, linhas.Count)
        Assert.Contains("Período de " & t0.ToString("dd/MM/yyyy") & " à " & t0.ToString("dd/MM/yyyy"), nav.Texto)
        Assert.Equal({id.ToString, t0.ToString("dd/MM/yyyy HH:mm:ss"), t0.AddMinutes(1).ToString("dd/MM/yyyy HH:mm:ss")}, linhas(1).Take(3).ToArray())
        Assert.Equal(t0.AddMinutes(6).ToString("dd/MM/yyyy HH:mm:ss"), linhas(1)(Array.IndexOf(linhas(0), "Chegada ao Local")))
        ' The quoted list the other reports take finds both of the day.
        Assert.Equal(2, Classes.Relatorio.TempoRespostaOcorrencia(1, t0.Date, t0.Date.AddDays(1), "'" & mun & "', '" & mun & "'", "").Rows.Count)
    End Sub

    <Fact>
    Public Sub R9_lista_os_ingressos_do_dia_por_perfil_e_exporta()
        Dim medico = Operadores.Cria("MEDICO", 0)
        Dim medicoID = Operadores.UltimoID
        Dim tarm = Operadores.Cria("TARM", 0)
        Dim tarmID = Operadores.UltimoID
        Dim ontem = Ocorrencias.DiaLivre()
        For Each registro In {({medicoID, 8}), ({medicoID, 14}), ({tarmID, 9})}
            Banco.Executa("INSERT INTO OperadoresLogs (OperadorID, LogIniDT, LogSaiDT) VALUES (@id, @ini, @sai)",
                          "@id", registro(0), "@ini", ontem.AddHours(registro(1)), "@sai", ontem.AddHours(registro(1) + 4))
        Next
        Banco.Executa("INSERT INTO OperadoresLogs (OperadorID, LogIniDT) VALUES (@id, @ini)", "@id", tarmID, "@ini", Date.Now)

        ' Default view: today's sign-ins, the latest first (the TARM's one among the first).
        nav.Abre("R9HistoricoIngresso.aspx")
        Assert.Equal({"Nome", "Entrada", "Saída", "Categoria", "Login"}, Grade(nav.Html)(0))
        Assert.Single(Grade(nav.Html).Where(Function(l) l.Last = tarm))

        ' The date box posts back on its own (and reloads the profiles), then the profile is picked.
        nav.Muda("tx_dtInicial", ontem.ToString("dd/MM/yyyy"))
        nav.Clica("bt_pesquisar", Navegador.Campos("dd_perfil", "MEDICO"))
        Dim linhas = Grade(nav.Html)
        Assert.Equal(3, linhas.Count)
        Assert.Equal({"MEDICO", medico}, linhas(1).Skip(3).ToArray())
        Assert.Equal(ontem.AddHours(14).ToString("dd/MM/yyyy HH:mm:ss"), linhas(1)(1))
        Assert.Equal(ontem.AddHours(8).ToString("dd/MM/yyyy HH:mm:ss"), linhas(2)(1))

        Exporta(medico, "OperadorApelido")
    End Sub

    <Fact>
    Public Sub R10_conta_as_vitimas_por_municipio_e_filtra_por_sexo()
        Dim mun = Municipio(10)
        Dim motivo = Ocorrencias.CriaItem("Motivo", "MotivoDS")
        Dim tipo = Ocorrencias.CriaItem("Tipo", "TipoDS")
        Dim a = Ocorrencias.Cria(dia.AddHours(8), motivoID:=motivo, municipioID:=mun)
        Dim b = Ocorrencias.Cria(dia.AddDays(1).AddHours(8), motivoID:=motivo, municipioID:=mun)
        Banco.Executa("UPDATE Ocorrencia SET TipoID = @t WHERE OcorrenciaID IN (@a, @b)", "@t", tipo, "@a", a, "@b", b)
        Ocorrencias.CriaVitima(a, "F", 30)
        Ocorrencias.CriaVitima(a, "M", 32)
        Ocorrencias.CriaVitima(b, "F", 50)

        ' Default view: the current year, every sex; one count a victim.
        nav.Abre("R10Motivo.aspx")
        Dim linha = LinhaDe(nav.Html, "TESTE RELATORIO 10")
        Assert.Equal("3", linha(mes))
        Assert.Equal("3", linha.Last)
        Assert.Equal("TOTAL", Grade(nav.Html).Last.First)

        ' Female victims of the municipality over the year the date boxes hold.
        nav.Clica("bt_insere_municipio", Navegador.Campos("box_municipio", mun.ToString))
        nav.Clica("bt_pesquisar", Navegador.Campos("dd_genero", "F"))
        linha = LinhaDe(nav.Html, "TESTE RELATORIO 10")
        Assert.Equal("2", linha(mes))
        Assert.Equal("2", linha.Last)
        TotalEmNegrito(nav.Html, 2)

        nav.Clica("bt_pesquisar", Navegador.Campos("tx_dtInicial", "31/02/" & ano, "tx_dtFinal", "01/03/" & ano))
        Assert.Contains("Data Inválida", nav.Texto)
    End Sub

End Class
