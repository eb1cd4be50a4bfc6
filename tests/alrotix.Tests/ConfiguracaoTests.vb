Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' The configuration area (ConfigCRU/), over HTTP on the running site. The Config and
''' config_municipio tests change state the whole site shares (the database version, Web.config),
''' so each keeps the change short and puts everything back in a Finally.
''' </summary>
Public Class ConfiguracaoTests

    ''' <summary>
    ''' Without a password, the one Operadores sets for every operator it creates is used.
    ''' </summary>
    Private Shared Sub EntraAdm(nav As Navegador, apelido As String, Optional senha As String = Operadores.Senha)
        nav.Abre("ConfigCRU/autenticaADM.aspx")
        nav.Clica("btEntrar", Navegador.Campos("txUser", apelido, "txSenha", senha))
    End Sub

    ''' <summary>What the update routines could touch, but must leave alone on an up-to-date database.</summary>
    Private Shared Function Retrato() As String
        ' This counts the system parameters and reads the CNES code, so a routine that added a
        ' parameter or rewrote the code would change the snapshot.
        Dim parametros = Banco.Valor("SELECT COUNT(*) FROM ParametrosSistema").ToString() & "/" &
                         Banco.Valor("SELECT Valor FROM ParametrosSistema WHERE Chave = 'CODIGO-CNES'").ToString()
        Dim tabelas = Banco.Valor("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME IN ('TEMPO_RESPOSTA', 'TEMPO_RESP_ITENS')").ToString()
        Dim intercorrencias = Banco.Valor("SELECT COUNT(*) FROM Intercorrencias WHERE IntercorrenciaDS = 'PACIENTE RECUSOU ATENDIMENTO'").ToString()
        ' The three parts are joined into one string, so a single Assert.Equal compares them all.
        Return parametros & "|" & tabelas & "|" & intercorrencias
    End Function

    <Fact>
    Public Sub AutenticaADM_aceita_administrador_e_recusa_os_demais()
        Dim nav As New Navegador()
        nav.Abre("ConfigCRU/Config.aspx?conf=bd")
        ' A visitor who is not signed in is sent to the admin sign-in.
        Assert.Contains("/ConfigCRU/autenticaADM.aspx", nav.Url)

        ' Profile 0 is refused for lack of permission, and profile 1 with a wrong password gets
        ' the password message.
        EntraAdm(nav, Operadores.Cria("TARM", 0))
        Assert.Contains("Usuário sem permissões Administrativas", nav.Texto)
        EntraAdm(nav, Operadores.Cria("ADM", 1), "errada")
        Assert.Contains("Senha incorreta!", nav.Texto)
        EntraAdm(nav, "ninguem" & Guid.NewGuid().ToString("N").Substring(0, 6))
        Assert.Contains("Usuário Inexistente", nav.Texto)
        nav.Abre("ConfigCRU/config_municipio.aspx?conf=municipio")
        Assert.Contains("/ConfigCRU/autenticaADM.aspx", nav.Url)

        EntraAdm(nav, Operadores.Cria("ADM", 1))
        ' After sign-in the site returns to the page first requested.
        Assert.EndsWith("/ConfigCRU/config_municipio.aspx?conf=municipio", nav.Url)
        Assert.Contains("Configurações Regionais", nav.Texto)
        ' A signed-in administrator skips the form.
        nav.Abre("ConfigCRU/autenticaADM.aspx")
        Assert.EndsWith("/ConfigCRU/config_municipio.aspx?conf=municipio", nav.Url)
    End Sub

    <Fact>
    Public Sub Config_leva_banco_antigo_a_versao_1_4_5()
        Dim apelido = Operadores.Cria("ADM", 1)
        Dim antes = Retrato()
        Dim nav As New Navegador()
        Try
            ' An older version number makes login.aspx send an admin to the database
            ' configuration.
            Banco.Executa("UPDATE ParametrosGerais SET VersaoSistema = '1.4.4'")
            nav.Abre("login.aspx")
            Assert.Contains("/ConfigCRU/autenticaADM.aspx", nav.Url)
            nav.Clica("btEntrar", Navegador.Campos("txUser", apelido, "txSenha", Operadores.Senha))
            Assert.EndsWith("/ConfigCRU/Config.aspx?conf=bd", nav.Url)
            Assert.Contains("Configuração de Conexão com o Banco de Dados", nav.Texto)
            Assert.Contains("alrotix em 127.0.0.1,1433", nav.Texto)
            Assert.Contains("Desatualizado", nav.Texto)
            nav.Clica("btAtualizar")
        Finally
            ' The WHERE clause skips the write when the update already set the version.
            Banco.Executa("UPDATE ParametrosGerais SET VersaoSistema = '1.4.5' WHERE VersaoSistema <> '1.4.5'")
        End Try
        ' These checks come after Finally, so the version is back even when they fail.
        Assert.Contains("Banco de dados atualizado com sucesso.", nav.Texto)
        Assert.DoesNotContain("falhou", nav.Texto)
        Assert.Contains("Atualizado (versão 1.4.5)", nav.Texto)
        Assert.Contains("config_municipio.aspx?conf=municipio", nav.Html)
        ' The database already had everything, so updating from the older number must leave the
        ' snapshot as it was.
        Assert.Equal(antes, Retrato())

        nav.Abre("login.aspx")
        ' Once updated, login.aspx stops redirecting.
        Assert.EndsWith("/login.aspx", nav.Url, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub Config_num_banco_atualizado_nao_muda_nada_e_relata_sucesso()
        Dim nav As New Navegador()
        EntraAdm(nav, Operadores.Cria("ADM", 1))
        nav.Abre("ConfigCRU/Config.aspx?conf=bd")
        Assert.Contains("Atualizado (versão 1.4.5)", nav.Texto)
        Dim antes = Retrato()

        nav.Clica("btAtualizar")
        Assert.Contains("Banco de dados atualizado com sucesso.", nav.Texto)
        For Each rotina In {"Estrutura (tabelas e campos): OK", "Variáveis da versão: OK", "Índices: OK", "Parâmetros do sistema: OK"}
            Assert.Contains(rotina, nav.Texto)
        Next
        Assert.Equal(antes, Retrato())
        Assert.Equal("1.4.5", Banco.Valor("SELECT VersaoSistema FROM ParametrosGerais").ToString())
    End Sub

    <Fact>
    Public Sub ConfigMunicipio_recusa_dados_incompletos_e_salva_no_banco_e_no_WebConfig()
        Dim arquivo = WebConfig()
        ' The raw bytes are kept, so the file can be written back exactly, including any
        ' byte-order mark.
        Dim original = File.ReadAllBytes(arquivo)
        Dim municipioAntes = Banco.Valor("SELECT Valor FROM ParametrosSistema WHERE Chave = 'MUNICIPIO-PADRAO'").ToString()
        Dim nomeAntes = Chave(XDocument.Load(arquivo), "MunicipioNM")
        Dim nav As New Navegador()
        EntraAdm(nav, Operadores.Cria("ADM", 1))
        Assert.EndsWith("/ConfigCRU/config_municipio.aspx?conf=municipio", nav.Url)
        Assert.Contains(nomeAntes, nav.Texto)
        ' Choosing the state posts back and fills the municipality list.
        nav.Muda("ddlUf", "SP")
        Assert.Contains(">CAMPINAS</option>", nav.Html)
        Try
            nav.Clica("btSalvar", Navegador.Campos("ddlMunicipio", "", "txDDD", "19"))
            Assert.Contains("Selecione o município.", nav.Texto)
            nav.Clica("btSalvar", Navegador.Campos("ddlMunicipio", "3509502", "txDDD", "1"))
            Assert.Contains("Informe o DDD (2 ou 3 dígitos).", nav.Texto)
            ' Rejected input must leave Web.config unchanged byte for byte.
            Assert.Equal(original, File.ReadAllBytes(arquivo))

            nav.Clica("btSalvar", Navegador.Campos("ddlMunicipio", "3509502", "txDDD", "19"))
            Assert.Contains("Configuração salva: CAMPINAS - SP, DDD 19.", nav.Texto)
            Assert.Equal("3509502", Banco.Valor("SELECT Valor FROM ParametrosSistema WHERE Chave = 'MUNICIPIO-PADRAO'").ToString())
            Dim salvo = XDocument.Load(arquivo)
            Assert.Equal("35", Chave(salvo, "EstadoID"))
            Assert.Equal("3509502", Chave(salvo, "MunicipioID"))
            Assert.Equal("CAMPINAS", Chave(salvo, "MunicipioNM"))
            Assert.Equal("19", Chave(salvo, "DDD"))

            ' Saving must keep both connection strings, in this order.
            Assert.Equal({"SQLConnectionString", "SQLConnectionString_crsamu"}, salvo.Root.Element("connectionStrings").Elements("add").Select(Function(e) e.Attribute("name").Value))

            ' Changing Web.config restarts the app, so Responde waits until login shows the new
            ' municipality.
            Dim login = Responde(Function(n) n.Texto.Contains("CAMPINAS"))
            Assert.Contains("CAMPINAS", login.Texto)

            ' The site starts again on the saved file: the new region, and sign-in works.
            Dim reinicio = Process.Start(New ProcessStartInfo("bash", "scripts/web.sh restart") With {.WorkingDirectory = Path.GetDirectoryName(Path.GetDirectoryName(Path.GetDirectoryName(arquivo))), .UseShellExecute = False})
            reinicio.WaitForExit()
            Assert.Equal(0, reinicio.ExitCode)
            Assert.Contains("CAMPINAS", Responde(Function(n) n.Texto.Contains("CAMPINAS")).Texto)
            Dim adm As New Navegador()
            EntraAdm(adm, "admin", "admin")
            Assert.Contains("CAMPINAS (código 3509502, estado 35, DDD 19)", adm.Texto)
            Operadores.Entra(adm, "admin", "admin")
            Assert.EndsWith("/Administrativo/Default.aspx", adm.Url)
        Finally
            ' Saved back through the page as well: Mono's host keeps the settings it saved in memory
            ' and does not reload Web.config when the file is written from outside.
            Dim volta As New Navegador()
            EntraAdm(volta, Operadores.Cria("ADM", 1))
            volta.Muda("ddlUf", "SP")
            ' The DDD is read from the original bytes, with the byte-order mark trimmed so the
            ' text parses as XML.
            volta.Clica("btSalvar", Navegador.Campos("ddlMunicipio", municipioAntes, "txDDD", Chave(XDocument.Parse(Text.Encoding.UTF8.GetString(original).TrimStart(ChrW(&HFEFF))), "DDD")))
            ' The original bytes are written over whatever the page saved.
            File.WriteAllBytes(arquivo, original)
            Banco.Executa("UPDATE ParametrosSistema SET Valor = @v WHERE Chave = 'MUNICIPIO-PADRAO'", "@v", municipioAntes)
            ' The test waits for the old name to appear again, so later tests see the restored
            ' region.
            Responde(Function(n) n.Texto.Contains(nomeAntes))
        End Try
    End Sub

    ''' <summary>Opens the login page until it answers as expected (the app restarts after a Web.config change).</summary>
    Private Shared Function Responde(pronto As Func(Of Navegador, Boolean)) As Navegador
        ' The wait is capped at three minutes.
        Dim limite = Date.Now.AddSeconds(180)
        Do
            Dim n As New Navegador()
            Try
                n.Abre("login.aspx")
                ' Only a 200 answer that passes the check counts. WebExceptions raised during a
                ' restart are swallowed, and the page is tried again after one second.
                If n.Status = 200 AndAlso pronto(n) Then Return n
            Catch ex As Net.WebException
            End Try
            ' When time runs out, the last Navegador is returned anyway, so the caller's assertion
            ' shows what the page said.
            If Date.Now > limite Then Return n
            Threading.Thread.Sleep(1000)
        Loop
    End Function

    Private Shared Function Chave(doc As XDocument, nome As String) As String
        ' This takes the first add element with that key; First throws when there is none.
        Return doc.Root.Element("appSettings").Elements("add").First(Function(e) CStr(e.Attribute("key")) = nome).Attribute("value").Value
    End Function

    ''' <summary>001_alrotix/src/Web.config, found by walking up from the test assembly's folder.</summary>
    Private Shared Function WebConfig() As String
        Dim pasta = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' On a tree without that folder, the walk reaches the root, Parent becomes Nothing, and
        ' the next FullName throws.
        Do Until Directory.Exists(Path.Combine(pasta.FullName, "001_alrotix"))
            pasta = pasta.Parent
        Loop
        Return Path.Combine(pasta.FullName, "001_alrotix", "src", "Web.config")
    End Function

End Class
