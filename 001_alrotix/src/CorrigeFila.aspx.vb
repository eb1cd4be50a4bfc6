' Admin page that shows basic data for one occurrence, taken from the ocoId query value, and
' offers buttons to correct its medical queue or its radio queue. Page_Load checks the session
' operator and fills the labels. It shows each button only when manut reports a pending correction
' of that kind, and otherwise replaces the content with a warning. The click handlers run after
' Page_Load on the same request. They reread the occurrence number from the label, call the
' matching manut correction and show a success or warning message.
Imports System.Data
Imports System.Data.SqlClient
Public Class CorrigeFila
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page fields start empty on every request, so ocorrenciaId, vitimaId and operadorId hold only
    ''' what the current Page_Load or click handler sets.
    ''' </summary>
    Dim ocorrenciaId As String
    Dim vitimaId As Integer
    Dim operadorId As Integer
    Dim dr As New DataTable
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Both buttons start hidden and are shown below only when a pending correction of their
        ' kind is found.
        bt_fixFila_med.Visible = False
        bt_fixFila_rad.Visible = False
        Try
            ' If the session has no OperadorID1, ToString throws, and the Catch sends the user to
            ' Login as well.
            If Not Session("OperadorID1").ToString = String.Empty Then
                ' The operator must pass both the single-login check and the admin check; VB And
                ' evaluates both calls.
                If Not (usuario_situacao.validaLoginUnico(Session("OperadorID1").ToString) And usuario_situacao.acessoAdmin(Session("OperadorID1").ToString)) Then
                    Response.Redirect("~/Login.aspx")
                End If
            Else
                Response.Redirect("~/Login.aspx")
            End If
        Catch ex As Exception
            Response.Redirect("~/Login.aspx")
        End Try
        ' When ocoId is missing or not numeric, ocorrenciaId stays Nothing, which VB treats as
        ' equal to String.Empty, so the lookup below is skipped.
        If IsNumeric(Request("ocoId")) Then
            ocorrenciaId = Request("ocoId")
            lb_nu_ocorrencia.Text = ocorrenciaId
        End If
        If Not IsNumeric(Request("corrigeOco")) Then
            If Not ocorrenciaId = String.Empty Then
                Try
                    dr = cl_pesquisa.OcoDadosBasicos(ocorrenciaId)
                    ' Rows(0) throws when the occurrence has no row; the Catch then shows the same
                    ' "no correction" warning.
                    If IsDBNull(dr.Rows(0).Item("OcorrenciaApelido")) Then
                        lb_apelido.Text = String.Empty
                    Else
                        lb_apelido.Text = CType(dr.Rows(0).Item("OcorrenciaApelido"), String)
                    End If
                    lb_data.Text = CType(dr.Rows(0).Item("DTHR"), String)
                    lb_telefone.Text = CType(dr.Rows(0).Item("Telefone"), String)
                    Dim fixFila_Med As Boolean
                    Dim fixFila_Rad As Boolean
                    fixFila_Med = manut.PossuiCorrecaoFilaMedico(ocorrenciaId)
                    fixFila_Rad = manut.PossuiCorrecaoFilaRadio(ocorrenciaId)
                    ' Each button is shown on its own: if only the medical queue is pending, only
                    ' bt_fixFila_med appears.
                    If fixFila_Med Or fixFila_Rad Then
                        If manut.PossuiCorrecaoFilaMedico(ocorrenciaId) Then
                            bt_fixFila_med.Visible = True
                        End If
                        If manut.PossuiCorrecaoFilaRadio(ocorrenciaId) Then
                            bt_fixFila_rad.Visible = True
                        End If
                    Else
                        div_conteudo.Visible = False
                        div_aviso.Visible = True
                        div_aviso.Attributes.Item("class") = "col-sm-12 text-center label-warning"
                        lb_aviso.Text = "Não há correção em fila para a ocorrência nº " + ocorrenciaId
                        bt_voltar.Visible = False
                    End If
                Catch ex As Exception
                    div_conteudo.Visible = False
                    div_aviso.Visible = True
                    div_aviso.Attributes.Item("class") = "col-sm-12 text-center label-warning"
                    lb_aviso.Text = "Não há correção em fila para a ocorrência nº " + ocorrenciaId
                    bt_voltar.Visible = False
                End Try
            End If
        End If
    End Sub

    Protected Sub bt_voltar_Click(sender As Object, e As EventArgs) Handles bt_voltar.Click
        ' Reloads the page for the same occurrence, using the id read from the query in this
        ' request's Page_Load.
        Response.Redirect("CorrigeFila.aspx?ocoId=" + ocorrenciaId)
    End Sub

    Protected Sub bt_fixFila_med_Click(sender As Object, e As EventArgs) Handles bt_fixFila_med.Click
        ' The medical correction needs the occurrence, victim and operator from the first row of
        ' OcoFilaMedico. If the label is not numeric, vitimaId and operadorId stay 0.
        If IsNumeric(lb_nu_ocorrencia.Text) Then
            dr = manut.OcoFilaMedico(lb_nu_ocorrencia.Text)
            ocorrenciaId = dr.Rows(0)("OcorrenciaID").ToString
            vitimaId = Convert.ToInt32(dr.Rows(0)("VitimaID"))
            operadorId = Convert.ToInt32(dr.Rows(0)("OperadorID"))
        End If
        If manut.CorrigirFilaMedico(Convert.ToInt64(ocorrenciaId), vitimaId, operadorId) Then
            ' Either outcome hides the content and reuses div_aviso, changing only its style class
            ' and text.
            div_conteudo.Visible = False
            div_aviso.Visible = True
            div_aviso.Attributes.Item("class") = "col-sm-12 text-center label-success"
            lb_aviso.Text = "Fila Corrigida"
        Else
            div_conteudo.Visible = False
            div_aviso.Visible = True
            div_aviso.Attributes.Item("class") = "col-sm-12 text-center label-warning"
            lb_aviso.Text = "Fila NÃO Corrigida. Entre em contato com o suporte"
        End If
    End Sub

    Protected Sub bt_fixFila_rad_Click(sender As Object, e As EventArgs) Handles bt_fixFila_rad.Click
        ' The radio correction needs only the occurrence number, and nothing is shown when the
        ' label is not numeric.
        If IsNumeric(lb_nu_ocorrencia.Text) Then
            ocorrenciaId = lb_nu_ocorrencia.Text
            If manut.CorrigirFilaRadio(CLng(ocorrenciaId)) Then
                div_conteudo.Visible = False
                div_aviso.Visible = True
                div_aviso.Attributes.Item("class") = "col-sm-12 text-center label-success"
                lb_aviso.Text = "Fila Corrigida"
            Else
                div_conteudo.Visible = False
                div_aviso.Visible = True
                div_aviso.Attributes.Item("class") = "col-sm-12 text-center label-warning"
                lb_aviso.Text = "Fila NÃO Corrigida. Entre em contato com o suporte"
            End If
        End If
    End Sub
End Class
