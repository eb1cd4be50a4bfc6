Imports Xunit

''' <summary>
''' The login page and the public panel, over HTTP on the running site.
''' </summary>
Public Class EntradaTests

    <Fact>
    Public Sub Login_leva_cada_perfil_ao_seu_modulo()
        Dim adm As New Navegador()
        ' The fixed admin account must land on the administrative module.
        Operadores.Entra(adm, "admin", "admin")
        Assert.EndsWith("/Administrativo/Default.aspx", adm.Url)

        Dim monitor As New Navegador()
        ' Cria returns the nickname, and Entra signs in with it using the default password.
        Dim apelido = Operadores.Cria("MNTDOR", 0)
        Operadores.Entra(monitor, apelido)
        Assert.EndsWith("/Monitoramento/monitor.aspx", monitor.Url)
        Assert.Contains("TODAS", monitor.Html)
        ' A successful sign-in sets Logado to 1 and writes exactly one log row for the new
        ' operator.
        Assert.Equal(1, CInt(Banco.Valor("SELECT Logado FROM OperadoresDados WHERE OperadorApelido = @a", "@a", apelido)))
        Assert.Equal(1, CInt(Banco.Valor("SELECT COUNT(*) FROM OperadoresLogs WHERE OperadorID = @id", "@id", Operadores.UltimoID)))
    End Sub

    <Fact>
    Public Sub Login_recusa_operador_desconhecido_inativo_e_senha_errada()
        Dim nav As New Navegador()
        ' A random six-character suffix makes a nickname that no operator has.
        Operadores.Entra(nav, "ninguem" & Guid.NewGuid().ToString("N").Substring(0, 6))
        Assert.Contains("alert('Operador não Encontrado ou inativo')", nav.Html)
        Operadores.Entra(nav, Operadores.Cria("MNTDOR", 0, ativo:=False))
        Assert.Contains("alert('Operador não Encontrado ou inativo')", nav.Html)
        ' A wrong password gives its own alert and keeps the browser on login.aspx.
        Operadores.Entra(nav, Operadores.Cria("MNTDOR", 0), "errada")
        Assert.Contains("alert('Senha Inválida')", nav.Html)
        Assert.EndsWith("/login.aspx", nav.Url, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub Login_mostra_versao_regiao_e_contadores_de_hoje()
        ' Today's occurrences are counted before any are made, so the expected counters are this
        ' count plus the occurrences this test adds.
        Dim antes = CInt(Banco.Valor("SELECT COUNT(*) FROM Ocorrencia WHERE DtHr >= @d AND DtHr < @f", "@d", Date.Today, "@f", Date.Today.AddDays(1)))
        ' LigacaoTP 2 is the type the recording tag reports as TROTE, so the trotes counter must
        ' be at least 1.
        Ocorrencias.Cria(Date.Now, ligacaoTP:=2)
        Dim nav As New Navegador()
        nav.Abre("login.aspx")
        Assert.Contains("1.4.5", nav.Html)
        Assert.Contains("SÃO PAULO", nav.Html)
        ' The pattern allows leading zeros in the label before the count.
        Assert.Matches("id=""lbl_Estat_Ligacoes""[^>]*>0*" & (antes + 1) & "<", nav.Html)
        ' A call made after the page was shown: Atualizar shows it.
        Ocorrencias.Cria(Date.Now)
        ' LinkButton8 refreshes the page, and the count must then include the second occurrence.
        nav.Clica("LinkButton8")
        Assert.Matches("id=""lbl_Estat_Ligacoes""[^>]*>0*" & (antes + 2) & "<", nav.Html)

        nav.Abre("painel_Tempo.aspx")
        Assert.Matches("id=""lbl_Estat_Ligacoes""[^>]*>0*" & (antes + 2) & "<", nav.Html)
        Assert.Matches("id=""lbl_Estat_Trotes""[^>]*>0*[1-9][0-9]*<", nav.Html)
    End Sub

End Class
