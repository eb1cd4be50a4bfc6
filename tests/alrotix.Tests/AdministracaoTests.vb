Imports Xunit

''' <summary>
''' The admin area (adm.Master, its home, password reset, occurrence search), over HTTP as an
''' administrator of the test's own (AcessoTP 1).
''' </summary>
Public Class AdministracaoTests

    Private ReadOnly nav As New Navegador()
    ''' <summary>
    ''' Each test instance makes its own administrator, whose nickname the sign-ins and page checks
    ''' below use.
    ''' </summary>
    Private ReadOnly apelido As String = Operadores.Cria("ADM", 1)

    <Fact>
    Public Sub Admin_entra_no_inicio_e_sai_para_o_login()
        Operadores.Entra(nav, apelido)
        Assert.EndsWith("/Administrativo/Default.aspx", nav.Url)
        ' The operator label must show exactly the nickname, and the menu must link to the search
        ' and to the password reset.
        Assert.Matches("id=""[^""]*lbl_operador""[^>]*>" & apelido & "<", nav.Html)
        Assert.Contains("pesquisa-ocorrencia.aspx", nav.Html)
        Assert.Contains("operador_senha.aspx", nav.Html)

        ' Signing out must clear Logado in OperadoresDados and end the session, so the admin home
        ' then sends back to login.
        nav.Clica("lnk_sair")
        Assert.EndsWith("/login.aspx", nav.Url, StringComparison.OrdinalIgnoreCase)
        Assert.Equal(0, CInt(Banco.Valor("SELECT Logado FROM OperadoresDados WHERE OperadorApelido = @a", "@a", apelido)))
        nav.Abre("Administrativo/Default.aspx")
        Assert.EndsWith("/login.aspx", nav.Url, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub Quem_nao_e_admin_volta_ao_login()
        Dim monitor As New Navegador()
        ' A monitor, made with 0 where the admin has 1, lands in his own module and not in the
        ' admin area.
        Operadores.Entra(monitor, Operadores.Cria("MNTDOR", 0))
        Assert.EndsWith("/Monitoramento/monitor.aspx", monitor.Url)
        ' Sent to login, which forwards a signed-in monitor to his own module.
        For Each pagina In {"Administrativo/Default.aspx", "operador_senha.aspx", "CancelaVeiculo.aspx?ocoId=1", "CorrigeFila.aspx?ocoId=1"}
            monitor.Abre(pagina)
            Assert.EndsWith("/Monitoramento/monitor.aspx", monitor.Url)
        Next
        Dim anonimo As New Navegador()
        ' Without any sign-in, the search page goes straight to login.
        anonimo.Abre("pesquisa-ocorrencia.aspx")
        Assert.EndsWith("/login.aspx", anonimo.Url, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub Senha_redefinida_para_a_padrao_entra_com_ela()
        Dim alvo = Operadores.Cria("MNTDOR", 0), alvoID = Operadores.UltimoID
        ' The target's password is first set to another value, so the later sign-in with "senha"
        ' succeeds only if the reset took effect.
        Banco.Executa("UPDATE OperadoresDados SET Senha = @s WHERE OperadorID = @id", "@s", New COMCRIPTO.clsCripto().fctCriptografa("esquecida"), "@id", alvoID)

        Operadores.Entra(nav, apelido)
        nav.Abre("operador_senha.aspx")
        nav.Clica("bt_reset")
        ' Resetting before choosing an operator must give an error, not a reset.
        Assert.Contains("Erro: Operador não selecionado", nav.Texto)

        ' Choosing the type MNTDOR lists the target; the reset is then posted with the operador
        ' field set to the target's id.
        nav.Muda("OperadorTp", "MNTDOR")
        Assert.Contains(">" & alvo & "<", nav.Html)
        nav.Clica("bt_reset", Navegador.Campos("operador", alvoID.ToString))
        Assert.Contains("A senha do Operador " & alvo & " foi redefinida com Sucesso!", nav.Texto)

        Dim outro As New Navegador()
        Operadores.Entra(outro, alvo, "senha")
        ' The reset password is "senha", and with it the monitor reaches his module.
        Assert.EndsWith("/Monitoramento/monitor.aspx", outro.Url)
    End Sub

    <Fact>
    Public Sub Pesquisa_por_periodo_telefone_operador_e_numero()
        Dim dia = Ocorrencias.DiaLivre()
        ' A random eight-digit number, so the phone search matches only this occurrence: 1 of 1.
        Dim telefone = New Random().Next(10000000, 99999999).ToString
        ' 5 October: inside 1/9 to 10/10, a range the unpadded 'yyyy/M/d' comparison refused.
        Dim porTelefone = Ocorrencias.Cria(New Date(dia.Year, 10, 5, 8, 0, 0), telefone:=telefone)
        Dim porOperador = Ocorrencias.Cria(dia.AddHours(9))
        ' The doctor both victims of porOperador are sent to; the operator filter searches by this
        ' destination.
        Dim destino = Operadores.Cria("MEDICO", 0), destinoID = Operadores.UltimoID
        For Each id In {porTelefone, porOperador}
            Ocorrencias.Completa(id)
        Next
        ' Two victims, both sent to the same doctor: one occurrence all the same.
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, VitimaID, OrigemDTHR, OperadorOrigem, OperadorDestino, RegistroDT) VALUES (@o, 1, @d, 1, @op, @d), (@o, 2, @d, 1, @op, @d)",
                      "@o", porOperador, "@d", dia.AddHours(9), "@op", destinoID)

        Operadores.Entra(nav, apelido)
        nav.Abre("pesquisa-ocorrencia.aspx")
        ' Builds a full filter with an empty phone, operator 0 and an empty number, so each search
        ' below sets only the criterion it tests.
        Dim periodo = Function(ini As Date, fim As Date) Navegador.Campos("txt_Ini_Dia", ini.Day.ToString, "txt_Ini_Mes", ini.Month.ToString, "txt_Ini_Ano", ini.Year.ToString,
                                                              "txt_Fim_Dia", fim.Day.ToString, "txt_Fim_Mes", fim.Month.ToString, "txt_Fim_Ano", fim.Year.ToString,
                                                              "txt_telefoneNM", "", "ddl_ListaOperador", "0", "txt_NM_Oco", "")

        Dim filtro = periodo(New Date(dia.Year, 9, 1), New Date(dia.Year, 10, 10))
        filtro("txt_telefoneDDD") = "11"
        filtro("txt_telefoneNM") = telefone
        nav.Clica("lnk_pesquisa", filtro)
        Assert.Contains("lightbox('iframe.1280.740','ficha-ocorrencia.aspx?ocorrenciaID=" & porTelefone & "')", nav.Html)
        Assert.Contains("Exibindo 1 - 1 de 1 Registros", nav.Texto)

        ' A range wide enough that only the destination operator narrows it; the two
        ' PosicaoOcorrencias rows must still yield a single result.
        filtro = periodo(New Date(1990, 1, 1), Date.Today)
        filtro("ddl_ListaOperador") = destinoID.ToString
        nav.Clica("lnk_pesquisa", filtro)
        Assert.Contains("ocorrenciaID=" & porOperador, nav.Html)
        Assert.Contains("Exibindo 1 - 1 de 1 Registros", nav.Texto)

        filtro = periodo(dia, dia)
        ' The number field is given only the last four digits of the id, for a single day.
        filtro("txt_NM_Oco") = Right(porOperador.ToString, 4)
        nav.Clica("lnk_pesquisa", filtro)
        Assert.Contains("ocorrenciaID=" & porOperador, nav.Html)
        Assert.DoesNotContain("ocorrenciaID=" & porTelefone, nav.Html)

        ' The record the lightbox opens shows it to the admin, each victim's decision under its number.
        Banco.Executa("INSERT INTO HISTORICO_DECISAO_GESTORA (OCORRENCIAID, VITIMAID, STATUS) VALUES (@o, 1, 'F'), (@o, 2, 'F')", "@o", porOperador)
        nav.Abre("ficha-ocorrencia.aspx?ocorrenciaID=" & porOperador)
        Assert.Contains("SOLICITANTE TESTE", nav.Texto)
        ' (.|\n)* lets the match cross line breaks; victim 1's block must come before victim 2's.
        Assert.Matches("numero-vitima'>1</p>Vítima(.|\n)*numero-vitima'>2</p>Vítima", nav.Texto)
    End Sub

    <Fact>
    Public Sub Pesquisa_recusa_periodo_invertido_ou_futuro()
        Operadores.Entra(nav, apelido)
        nav.Abre("pesquisa-ocorrencia.aspx")
        Dim amanha = Date.Today.AddDays(1)
        ' Two refusals: an end date before the start (10/10/2019 to 1/9/2019), and a period ending
        ' tomorrow, in the future.
        For Each ini In {New Date(2019, 10, 10), Date.Today}
            Dim fim = If(ini = Date.Today, amanha, New Date(2019, 9, 1))
            nav.Clica("lnk_pesquisa", Navegador.Campos("txt_Ini_Dia", ini.Day.ToString, "txt_Ini_Mes", ini.Month.ToString, "txt_Ini_Ano", ini.Year.ToString,
                                             "txt_Fim_Dia", fim.Day.ToString, "txt_Fim_Mes", fim.Month.ToString, "txt_Fim_Ano", fim.Year.ToString))
            Assert.Contains("alert('Data Inconsistente !!!')", nav.Html)
        Next
    End Sub

End Class
