Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data
Imports COMCRIPTO

Public Class Alterar_Senha
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Holds the operator row loaded in bt_salvar_Click. It is reassigned on every save click
    ''' because the page object does not survive between requests.
    ''' </summary>
    Dim dr As DataTable
    ''' <summary>
    ''' fctCriptografa puts plain text into the stored form. The typed current password is compared
    ''' with Senha in that form, and the new password is saved in it.
    ''' </summary>
    Dim objCripto As New clsCripto
    Dim ex As Exception


    ''' <summary>
    ''' On the first request, copies the session operator id into the hidden field that the home
    ''' link uses. Any failure sends the user to login, for example when ToString throws because
    ''' there is no session value.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not IsPostBack Then
            Try
                HiddenFieldidUser.Value = Session("OperadorID1").ToString.Trim

                Call carregar()
            Catch

                VoltaLogin()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Fills the header labels: the version from the first VERSAO-SISTEMA row, the region from app
    ''' settings, and the client address. If there is no version row, Rows(0) throws and Page_Load
    ''' redirects to login.
    ''' </summary>
    Protected Sub carregar()

        Dim ComandoSql = Acesso_Dados.CreateCommand()
        ComandoSql.CommandText = "SELECT Valor FROM ParametrosSistema WHERE Chave = 'VERSAO-SISTEMA'"
        Dim dresult = Acesso_Dados.ExecuteReader(ComandoSql)
        lbl_Versao.Text = dresult.Rows(0)("Valor").ToString()

        lbl_Regiao.Text = ConfigurationManager.AppSettings("MunicipioNM")

        ' Prefers the forwarded-for header and falls back to REMOTE_ADDR when that header is
        ' absent or empty.
        Dim ipfor As String = Request.ServerVariables("HTTP_X_FORWARDED_FOR")
        If ipfor Is Nothing OrElse ipfor = "" Then
            ipfor = Request.ServerVariables("REMOTE_ADDR")

        End If
        lbl_ip.Text = ipfor


    End Sub


    ''' <summary>
    ''' Logs off only when the session has an operator id, but redirects to login in either case.
    ''' </summary>
    Protected Sub lnk_sair_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim usuarioID As String = usuarioSessao()
        If usuarioID IsNot Nothing Then
            Call logoff(usuarioID)
        End If
        Response.Redirect("~/login.aspx")
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of throwing when the session has no operator, so each caller decides
    ''' what to do.
    ''' </summary>
    Private Function usuarioSessao() As String
        Dim usuario As Object = Session("OperadorID1")
        If usuario Is Nothing Then
            Return Nothing
        End If
        Return usuario.ToString.Trim
    End Function

    ''' <summary>
    ''' Clears the session id before touching the database. It then sends one batch that resets the
    ''' logged flag and extension, deletes the logged-in row, and stamps the exit time on the
    ''' operator's newest log entry by MOVIMENTACAODTHR.
    ''' </summary>
    Protected Function logoff(usuarioID As String) As Boolean
        Dim resultado = False
        Dim linkR = ConfigurationManager.ConnectionStrings("SQLConnectionString").ToString
        Using conR As New SqlClient.SqlConnection(linkR)
            Session("OperadorID1") = Nothing
            Dim sqlstring As String = " UPDATE OPERADORESDADOS SET LOGADO = 0, OPERADOR_RAMAL=NULL WHERE OPERADORID = @USUARIOID  DELETE FROM OPERADORESLOGADOS WHERE OPERADORID =  @USUARIOID  UPDATE  OPERADORESLOGS SET LOGSAIDT = @DATAPARAM  WHERE OPERADORID = @USUARIOID AND MOVIMENTACAODTHR =(SELECT  TOP 1 MOVIMENTACAODTHR FROM OPERADORESLOGS WHERE OPERADORID = @USUARIOID ORDER BY MOVIMENTACAODTHR DESC) "
            Using sqlupClass As New SqlCommand(sqlstring, conR) With {.CommandType = CommandType.Text}
                Dim data_executa = DateTime.Now
                sqlupClass.Parameters.Add(New SqlParameter("@USUARIOID", usuarioID))
                sqlupClass.Parameters.Add(New SqlParameter("@DATAPARAM", data_executa))
                conR.Open()
                Dim numero = sqlupClass.ExecuteNonQuery()
                ' ExecuteNonQuery reports the rows affected across the whole batch. If one row
                ' changes in each of the three tables, it returns 3, so the function yields False.
                If numero = 1 Then
                    resultado = True
                End If
            End Using
        End Using

        Return resultado

    End Function

    ''' <summary>
    ''' Hides earlier messages first. The current password is checked before the new length, and the
    ''' first check that fails shows its message and stops.
    ''' </summary>
    Protected Sub bt_salvar_Click(ByVal sender As Object, ByVal e As EventArgs)
        err_senha.Visible = False
        err_tamanho.Visible = False
        lb_aviso.Visible = False

        Dim usuarioID As String = usuarioSessao()
        If usuarioID Is Nothing Then
            VoltaLogin()
            Exit Sub
        End If

        dr = selecionaUsuario(usuarioID)
        ' Assumes the query found the operator; Rows(0) throws on an empty table.
        Dim senha As String = dr.Rows(0)("Senha").ToString()

        If Not objCripto.fctCriptografa(tx_senha.Text) = senha Then
            err_senha.Text = "<br />Senha Incorreta"
            err_senha.Visible = True
            Exit Sub

        ElseIf tx_novaSenha2.Text.Length < 5 Then
            err_tamanho.Text = "<br />A nova senha deve conter no mínimo 5 caracteres"
            err_tamanho.Visible = True

            Exit Sub
        Else
            Try

                Dim novaSenha As String = objCripto.fctCriptografa(tx_novaSenha2.Text)

                ' The nickname returned by altera_senha is ignored here.
                altera_senha(Convert.ToInt32(dr.Rows(0)("OperadorId")), novaSenha)

                lb_aviso.CssClass = "av_sucesso"
                lb_aviso.Text = "Senha alterada com Sucesso"
                lb_aviso.Visible = True

                ' After success, the inputs and buttons are hidden so the form cannot be submitted
                ' again from this view.
                lb01.Visible = False
                lb02.Visible = False
                lb03.Visible = False

                tx_senha.Visible = False
                tx_novaSenha1.Visible = False
                tx_novaSenha2.Visible = False

                bt_salvar.Visible = False
                bt_cancelar.Visible = False

            Catch ex As Exception
                lb_aviso.Text = "Ocorreu um Erro: " & ex.ToString
                lb_aviso.CssClass = "av_erro"
                lb_aviso.Visible = True
            End Try
        End If


    End Sub

    Public Shared Function selecionaUsuario(usuarioID As String) As System.Data.DataTable
        Dim ComandoSql = Acesso_Dados.CreateCommand()
        ComandoSql.CommandText = "SELECT OperadoresDados.OperadorID, OperadoresDados.Senha, OperadoresDados.OperadorApelido FROM OperadoresDados (nolock) WHERE OperadoresDados.OperadorID=@usuarioID"
        Dim parametroUsuario = ComandoSql.CreateParameter()
        parametroUsuario.ParameterName = "@usuarioID"
        ' A null id is sent as an empty string rather than as a null value.
        parametroUsuario.Value = If(usuarioID, String.Empty)
        ComandoSql.Parameters.Add(parametroUsuario)
        Dim dresult = Acesso_Dados.ExecuteReader(ComandoSql)
        Return dresult
    End Function

    ''' <summary>
    ''' Writes the password through a parameter, then clears the parameters and reuses the same
    ''' command to read the nickname. Rows(0) throws if no row matches the id.
    ''' </summary>
    Public Shared Function altera_senha(id As Integer, senha As String) As String
        Dim ComandoSql = Acesso_Dados.CreateCommand()
        ComandoSql.CommandText = "UPDATE OperadoresDados SET Senha =@senha WHERE OperadorID =" & id
        Dim parametroSenha = ComandoSql.CreateParameter()
        parametroSenha.ParameterName = "@senha"
        parametroSenha.Value = If(senha, String.Empty)
        ComandoSql.Parameters.Add(parametroSenha)
        Acesso_Dados.ExecuteNoneQuery(ComandoSql)
        ComandoSql.Parameters.Clear()
        ComandoSql.CommandText = "SELECT OperadorApelido FROM OperadoresDados WHERE OperadorID =" & id
        Dim dt As System.Data.DataTable = Acesso_Dados.ExecuteReader(ComandoSql)
        Return dt.Rows(0)("OperadorApelido").ToString()

    End Function

    ''' <summary>
    ''' Only empties the three password boxes; there is no navigation.
    ''' </summary>
    Protected Sub bt_cancelar_Click(ByVal sender As Object, ByVal e As EventArgs)

        tx_senha.Text = String.Empty
        tx_novaSenha1.Text = String.Empty
        tx_novaSenha2.Text = String.Empty

    End Sub

    Protected Sub VoltaLogin()
        Response.Redirect("~/login.aspx")
    End Sub

    Protected Sub lnk_home_Click(sender As Object, e As EventArgs)

        ' Sends the id stored in the hidden field to Monitor.aspx in the query string.
        Response.Redirect("Monitor.aspx?operadorID1=" & HiddenFieldidUser.Value)

    End Sub


End Class
