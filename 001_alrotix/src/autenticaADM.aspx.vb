' Authenticates an administrator and sends them to the configuration pages. The login button looks
' up the operator by login name, compares the stored password with the encrypted typed password,
' and requires access type 1 before LoginOk records the login. LoginOk stores a fresh GUID both in
' the session and in application state under the login name, and on later loads Page_Load compares
' the two copies to skip the form. Because application state is shared by all sessions, a newer
' login of the same user replaces the GUID, so only the latest session still matches.
Imports System.Data
Imports System.Collections.Generic
Imports fb
Imports gravador
Imports vb = Microsoft.VisualBasic
Imports System.Web
Imports COMCRIPTO

Public Class autenticaADM
    Inherits System.Web.UI.Page

    Protected WithEvents txUser As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txSenha As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbErro As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btEntrar As Global.System.Web.UI.WebControls.Button

    Dim strUser As String

    Dim strSenha As String
    Dim strAcessoTP As String
    Dim strOperadorID As String
    Dim strProfTP As String
    Dim strAppUser As String
    Dim dr As DataTable
    Public CRIPTOGRAFIA As New COMCRIPTO.clsCripto
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            ' Only sessions that went through LoginOk carry OperadorID2. The value is converted to
            ' Int32 before the lookup, so a non-numeric value throws into the empty Catch and the
            ' form is shown.
            If Session("OperadorID2") <> Nothing Then
                dr = usuario_seleciona.UsuarioSelecionaID(Convert.ToInt32(Session("OperadorID2").ToString).ToString)
                strAppUser = dr.Rows(0).Item("OperadorApelido").ToString()
                ' Redirects only when this session's token equals the one application state holds
                ' for the user, meaning this is the user's most recent login.
                If Session("configADM") = Application(strAppUser) Then
                    Response.Redirect("config_municipio.aspx?conf=municipio")
                End If

            End If
        Catch ex As Exception

        End Try


    End Sub

    Protected Sub btEntrar_Click(sender As Object, e As EventArgs) Handles btEntrar.Click

        dr = usuario_seleciona.UsuarioSeleciona(txUser.Text)
        Try
            If dr.Rows.Count > 0 Then
                strUser = dr.Rows(0).Item("OperadorApelido").ToString()
                strOperadorID = dr.Rows(0).Item("OperadorID").ToString()
                strSenha = dr.Rows(0).Item("Senha").ToString()
                strAcessoTP = dr.Rows(0).Item("AcessoTP").ToString()
                strProfTP = dr.Rows(0).Item("ProfisionalTP").ToString()
                strUser = Me.txUser.Text
                dr.Clear()
                ' The typed password goes through the same encryption as the stored value, so
                ' equal encrypted strings stand for a correct password.
                If strSenha = CRIPTOGRAFIA.fctCriptografa(txSenha.Text) Then
                    If Convert.ToInt32(strAcessoTP) = 1 Then

                        lbErro.Text = ""
                        btEntrar.CssClass = "btn btn-success"
                        LoginOk(strOperadorID, txUser.Text)
                        ' On a failed database structure check the user goes to the connection
                        ' setup page (conf=bd); otherwise to regional settings.
                        If Not Estrutura.VerificaVersao() Then
                            Response.Redirect("Config.aspx?conf=bd")
                        Else
                            Response.Redirect("config_municipio.aspx?conf=municipio")
                        End If
                    Else
                        lbErro.Text = "Usuário sem permissões Administrativas"
                        btEntrar.CssClass = "btn btn-danger"
                    End If
                Else
                    lbErro.Text = "Senha incorreta!"
                    btEntrar.CssClass = "btn btn-danger"
                End If
            Else
                lbErro.Text = "Usuário Inexistente"
                btEntrar.CssClass = "btn btn-danger"
            End If

        Catch ex As Exception
            lbErro.Text = "Erro ao autenticar. Tente novamente."
            btEntrar.CssClass = "btn btn-danger"
        End Try
    End Sub
    Protected Sub LoginOk(ByVal operadorID As String, ByVal usuario As String)

        ' A new random token is made for each login, so an earlier session's token stops matching
        ' in Page_Load.
        Dim configADM As String = System.Guid.NewGuid().ToString
        Dim strAppUser As String = usuario
        'Remove as variaves de sesao 

        Session.Remove("OcorrenciaID")

        'Atribui variaveis de sesao
        Session("OperadorID2") = operadorID


        'Atribui varivel de aplicação(Aquela qe possui o mesmo valor para todos os usuarios)
        usuario_log_entrada.UsuarioLogEntrada(operadorID, Request.ServerVariables.Item("Remote_ADDR").ToString())
        usuario_situacao.UsuarioSituacao(operadorID)
        Session("configADM") = configADM
        Application(strAppUser) = configADM

    End Sub



End Class
