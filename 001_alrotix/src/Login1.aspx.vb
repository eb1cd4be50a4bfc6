Imports COMCRIPTO.clsCripto
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Web.UI
Imports System.Net.Mail
Imports System.Web.UI.WebControls
Imports System.Web.HttpBrowserCapabilities
Imports System.Web
Imports System.Configuration

''' <summary>
''' Login page: on first load it sends an already identified operator to the area for their profile,
''' and otherwise shows version, architecture, today's statistics and news. The Entrar button checks
''' the typed credentials, opens the session and routes the operator by the same profile rules.
''' </summary>
Public Class Login1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Transforms the typed password with fctCriptografa so it can be compared with the Senha
    ''' column stored for the operator.
    ''' </summary>
    Public CRIPTOGRAFIA As New COMCRIPTO.clsCripto()

    ''' <summary>
    ''' A new page instance is created for each request, so these fields hold values only while one
    ''' request is handled.
    ''' </summary>
    Dim strLogado As String
    Dim strPerfilCod As String
    Dim strProfTP As String
    Dim strAcessoTP As String
    Dim strOperadorID As String
    Dim strOperadorNM As String

    ''' <summary>
    ''' One DataTable variable is reused by most queries below, and each block calls Clear after
    ''' reading its first row.
    ''' </summary>
    Dim dr As DataTable
    ''' <summary>
    ''' The statistics window runs from 00:00:01 to 23:59:59 of the server's current day, built by
    ''' appending the time to today's date text and parsing the result back.
    ''' </summary>
    Dim DtInicioPadrao As Date = Convert.ToDateTime(Date.Today & " 00:00:01")
    Dim DtFinalPadrao As Date = Convert.ToDateTime(Date.Today & " 23:59:59")

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then

            Try
                If Not Estrutura.VerificaVersao() Then
                    Response.Redirect("ConfigCRU/Config.aspx?conf=bd")
                End If
            Catch Ex As Exception
                ' Only errors whose message mentions a failed login or "não definida" lead to the
                ' configuration page; any other exception is swallowed and loading continues.
                If Ex.Message.Contains("Login failed") Or Ex.Message.Contains("não definida") Then
                    Response.Redirect("ConfigCRU/Config.aspx?conf=bd")
                End If
            End Try


            ' In VB an empty string compares equal to Nothing, so both a missing entry and the ""
            ' stored here take this branch. ASP.NET session keys ignore case, so this is the same
            ' entry LoginOk writes as OperadorID1.
            If Session("operadorID1") = Nothing Then
                Session("operadorID1") = ""
            Else
                If Estrutura.IsAppConectado Then
                    strOperadorID = Session("operadorID1")

                    ' The stored ID is turned into the operator's nickname, and the full record is
                    ' then loaded by nickname through the same lookup the login button uses.
                    dr = usuario_seleciona.UsuarioSelecionaID(strOperadorID)
                    strOperadorNM = dr.Rows(0)("OperadorApelido").ToString
                    dr.Clear()

                    dr = usuario_seleciona.UsuarioSeleciona(strOperadorNM)

                    strAcessoTP = dr.Rows(0)("AcessoTP").ToString
                    strPerfilCod = dr.Rows(0)("PerfilCod").ToString
                    strProfTP = dr.Rows(0)("ProfisionalTP").ToString

                    dr.Clear()

                    ' AcessoTP holds text and is converted for a numeric comparison. With 0 the
                    ' target depends on the professional type, with 1 it is the administrative
                    ' area, and any other value or professional type leaves the operator on this
                    ' page.
                    If strAcessoTP = 0 Then
                        If strProfTP = "TARM" Or strProfTP = "MEDICO" Then
                            Response.Redirect("Default_Atendimento.aspx")
                        ElseIf strProfTP = "RADOPE" Then
                            Response.Redirect("Default_Frota.aspx")
                        ElseIf strProfTP = "MNTDOR" Then
                            Response.Redirect("~/Monitoramento/monitor.aspx")
                        End If

                    ElseIf strAcessoTP = 1 Then
                        Response.Redirect("~/Administrativo/Default.aspx")
                    End If

                End If


            End If


            lbl_data.Text = util.ver_data()

            Try
                ' This local dr hides the page field inside the Try. If the version cannot be
                ' read, the database is treated as unreachable.
                Dim dr As DataTable = geral.geral_versao()
                lbl_Versao.Text = dr.Rows(0)("Valor")
                dr.Clear()
            Catch ex As Exception
                Dim strScript As String

                strScript = "Não foi Possível Conexão com o Banco de Dados - ERRO: 0001 "
                ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), "mensagem", "alert('" & strScript & "');", True)

                Response.Redirect("~/ConfigCRU/config.aspx?conf=bd")
                Exit Sub
            End Try

            If Not Request.Browser.Browser.Contains("Firefox") Then
                Dim avisoFirefox As String = "<h2 style='color:red; text-align: center'>Utilize o Mozilla Firefox:</h2><p style='color:brown; font-size:12px; text-align: center'>Caso não tenha instalado, <a href='https://www.mozilla.org/pt-BR/firefox/new/?scene=2' target='_blank'>baixe aqui</a> a versão mais recente</p>"
                lit_alertaFirefox.Text = avisoFirefox
            End If

            If alrotix.IsArchitecture.InternalCheckIsWow64() Then
                lbArquitetura.Text = "64-bits"
            Else
                lbArquitetura.Text = "32-bits"
                lbArquitetura.Attributes.Add("style", "background-color:red; color:white")
            End If

            Dim bitsbd As String = alrotix.IsArchitecture.verificaVersaoDB
            lbArquitetura.Text += " | BD: " & bitsbd
            ' The red style is also applied whenever the database text lacks "64", whatever the
            ' result for the application.
            If Not bitsbd.Contains("64") Then
                lbArquitetura.Attributes.Add("style", "background-color:red; color:white")
            End If

            ' These placeholders stay visible if any query below fails, because the catch block at
            ' the end is empty.
            lbl_Estat_Ligacoes.Text = "0000"
            lbl_Estat_Trotes.Text = "0000"
            lbl_Esta_TempoResposta.Text = "0000"
            lbl_Estat_Tempo_MR.Text = "0000"
            lbl_Estat_Tempo_TARM.Text = "0000"

            Try
                dr = estat.quantidadeLigacoes(DtInicioPadrao, DtFinalPadrao)
                ' The value is left-padded and cut to its last four characters, so 37 becomes
                ' "0000037" and then "0037".
                If dr.Rows.Count > 0 Then lbl_Estat_Ligacoes.Text = Right("00000" & dr.Rows(0)("Valor"), 4)


                dr.Clear()

                dr = estat.quantidadeTrotes(DtInicioPadrao, DtFinalPadrao)
                If dr.Rows.Count > 0 Then lbl_Estat_Trotes.Text = Right("00000" & dr.Rows(0)("Valor"), 4)

                dr.Clear()

                ' The three celReader calls differ only in their fourth and fifth arguments. Each
                ' fills a different time label from the TEMPO column of the first row, shows
                ' "0000" for DBNull, and closes its reader before the next call.
                Dim qrCels = Classes.Relatorio.celReader(DtInicioPadrao.Day, DtInicioPadrao.Month, DtInicioPadrao, DtFinalPadrao, 1, 8, 0, False)
                If qrCels.HasRows Then
                    dr.Load(qrCels)
                    If dr.Rows.Count > 0 Then lbl_Esta_TempoResposta.Text = IIf(IsDBNull(dr.Rows(0).Item("TEMPO")), "0000", dr.Rows(0).Item("TEMPO"))
                End If
                qrCels.Close()


                dr.Clear()

                qrCels = Classes.Relatorio.celReader(DtInicioPadrao.Day, DtInicioPadrao.Month, DtInicioPadrao, DtFinalPadrao, 1, 2, 0, False)
                If qrCels.HasRows Then
                    dr.Load(qrCels)
                    If dr.Rows.Count > 0 Then lbl_Estat_Tempo_TARM.Text = IIf(IsDBNull(dr.Rows(0).Item("TEMPO")), "0000", dr.Rows(0).Item("TEMPO"))
                End If
                qrCels.Close()

                dr.Clear()

                qrCels = Classes.Relatorio.celReader(DtInicioPadrao.Day, DtInicioPadrao.Month, DtInicioPadrao, DtFinalPadrao, 3, 4, 0, False)
                If qrCels.HasRows Then
                    dr.Load(qrCels)
                    If dr.Rows.Count > 0 Then lbl_Estat_Tempo_MR.Text = IIf(IsDBNull(dr.Rows(0).Item("TEMPO")), "0000", dr.Rows(0).Item("TEMPO"))
                End If
                qrCels.Close()

                dr.Clear()
            Catch ex As Exception

            End Try

            ' Each news row is appended to the literal as a table row holding the title in bold,
            ' the text, and the source with its DTHR formatted as dd/MM/yyyy HH:mm:ss.
            dr = geral.carrega_noticia("0")

            For i As Int32 = 0 To dr.Rows.Count - 1

                lt_noticia.Text = lt_noticia.Text & "<tr>" & _
             "<td><b>" & dr.Rows(i)("TituloDS").ToString & "</b><br /><br />" & dr.Rows(i)("NoticiaDS").ToString & "<br /><br />" & _
             "<i>fonte: " & dr.Rows(i)("FonteDS").ToString & " - " & Format(dr.Rows(i)("DTHR"), "dd/MM/yyyy HH:mm:ss") & "</i><br /><br /></td></tr>"

            Next


            dr.Clear()

            Dim EndIP As String
            ' The forwarded-for header is preferred, and REMOTE_ADDR is used when it is absent or
            ' empty. The value is HTML-encoded before it is shown.
            EndIP = Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            If (EndIP = "" Or EndIP Is Nothing) Then
                EndIP = Request.ServerVariables("REMOTE_ADDR")
            End If

            lbl_ip.Text = HttpUtility.HtmlEncode(EndIP)

            txtUsuario.Attributes.Add("onfocus", "this.value='';this.className='txt'")
            ' Focusing either box clears it, and the password box also switches to type password
            ' at that moment.
            txtSenha.Attributes.Add("onfocus", "this.value='';this.className='txt'; this.type='password'")

            ' The region comes from the MunicipioNM application setting and cannot be edited.
            txtRegional.Text = ConfigurationManager.AppSettings("MunicipioNM")
            txtRegional.Enabled = False

            Dim strScriptLocalizacao As String = "form1.txtUsuario.focus();"
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "script_Focus", strScriptLocalizacao, True)
        Else
            ' On postbacks only the focus script is registered, so labels and statistics keep the
            ' values they already hold.
            Dim strScriptLocalizacao As String = "form1.txtUsuario.focus();"
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "script_Focus", strScriptLocalizacao, True)
            Exit Sub
        End If
    End Sub

    Protected Sub LinkButton8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkButton8.Click
        ' Requests the same path again without its query string, which reloads the page as a first
        ' visit.
        Response.Redirect(Request.Url.AbsolutePath)
    End Sub

    Protected Sub lnkEntrar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkEntrar.Click

        ' "000" means no message, "001" means the operator was not found, and "002" means the
        ' password did not match.
        Dim scriptString As String = "000"

        ' The user name is trimmed before lookup, but the password is transformed exactly as
        ' typed.
        dr = usuario_seleciona.UsuarioSeleciona(txtUsuario.Text.Trim)

        If dr.Rows.Count > 0 Then

            Dim strSenhaBD As String = dr.Rows(0)("Senha").ToString

            strOperadorID = dr.Rows(0)("OperadorID").ToString
            strLogado = dr.Rows(0)("Logado").ToString

            strAcessoTP = dr.Rows(0)("AcessoTP").ToString
            strPerfilCod = dr.Rows(0)("PerfilCod").ToString
            strProfTP = dr.Rows(0)("ProfisionalTP").ToString

            dr.Clear()

            If (strSenhaBD = CRIPTOGRAFIA.fctCriptografa(txtSenha.Text)) Then
                ' The session is opened before routing. If the profile matches no redirect rule,
                ' the operator stays here logged in and sees no message.
                LoginOk(strOperadorID, txtUsuario.Text.Trim)

                If strAcessoTP = 0 Then
                    If strProfTP = "TARM" Or strProfTP = "MEDICO" Then
                        Response.Redirect("Default_Atendimento.aspx")
                    ElseIf strProfTP = "RADOPE" Then
                        Response.Redirect("Default_Frota.aspx")
                    ElseIf strProfTP = "MNTDOR" Then
                        Response.Redirect("~/Monitoramento/monitor.aspx")
                    End If

                ElseIf strAcessoTP = 1 Then
                    Response.Redirect("~/Administrativo/Default.aspx")
                End If

            Else
                scriptString = "002"
            End If
        Else
            scriptString = "001"
        End If

        If scriptString <> "000" Then
            If scriptString = "001" Then
                Dim script As String = "alert('Operador não Encontrado ou inativo')"
                ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), "alert", script, True)
                Call LoginErro()
            End If

            If scriptString = "002" Then
                Dim script1 As String = "alert('Senha Inválida')"
                ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), "alert", script1, True)
                Call LoginErro()
            End If
        End If
    End Sub

    Protected Sub LoginOk(ByVal operadorID As String, ByVal usuario As String)
        ' A new GUID is created for each successful login.
        Dim sgUserSessionID As String = System.Guid.NewGuid.ToString()
        Dim strUserName As String = usuario

        ' Any OcorrenciaID left from a previous use of the session is dropped.
        Session.Remove("OcorrenciaID")

        Session("OperadorID1") = operadorID

        ' The entry log records REMOTE_ADDR directly, not the forwarded address shown on the page.
        usuario_log_entrada.UsuarioLogEntrada(operadorID, Request.ServerVariables("Remote_ADDR").ToString)

        usuario_situacao.UsuarioSituacao(operadorID)

        Session("sessaoUsuario") = sgUserSessionID
        ' Application state is shared by every session, so for each user name it keeps only the
        ' GUID of the most recent login, and that GUID is also stored in this session.
        Application(strUserName) = sgUserSessionID
    End Sub

    Protected Sub LoginErro()
        ' Both boxes are emptied after either failure message, so the operator must type both
        ' values again.
        txtUsuario.Text = ""
        txtSenha.Text = ""
    End Sub

    Protected Sub AtualizaParametrosSistema()
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand

        ' One batch of four UPDATE statements sets fixed values for four ParametrosSistema keys,
        ' and all four run in a single ExecuteNoneQuery call.
        cmd.CommandText = " UPDATE ParametrosSistema " & _
                            " SET Valor = 'http://localhost/alrotix/' " & _
                            " WHERE Chave = 'HTTP-DRAROVAN' " & _
                            " UPDATE ParametrosSistema " & _
                            " SET Valor = 'http://localhost/alrotixadm/' " & _
                            " WHERE Chave = 'HTTP-DRAROVAN-ADM' " & _
                            " UPDATE ParametrosSistema " & _
                            " SET Valor = 'http://localhost/alrotixmonitor/Monitor.aspx' " & _
                            " WHERE Chave = 'HTTP-DRAROVAN-MNT' " & _
                            " UPDATE ParametrosSistema " & _
                            " SET Valor = 'http://localhost:56709/Modulos/alrotixrel/R1ChamadasRecebidas.aspx' " & _
                            " WHERE Chave = 'HTTP-DRAROVAN-REL' "

        Acesso_Dados.ExecuteNoneQuery(cmd)
    End Sub

    Protected Sub AtualizaBanco()
    End Sub
End Class
