''' <summary>
''' Serves an admin page that either lists the vehicles of an occurrence or cancels one of them.
''' Page_Load first requires a non-empty "OperadorID1" session value that passes both the
''' single-login and admin-access checks, and otherwise redirects to Login.aspx. When "cancelVeicId"
''' and "vseq" are both numeric, it calls CancelarVeiculo with "ocoId" and shows a success or
''' warning notice in place of the content. Otherwise it fills the header labels from the first row
''' of the occurrence's vehicle table and binds that table to the grid.
''' </summary>
Public Class CancelaVeiculo
    Inherits System.Web.UI.Page
    Dim veiculoId As Integer
    Dim veiculoSeq As Integer
    Dim ocorrenciaId As String
    Dim dr As DataTable = New DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If Not Session("OperadorID1").ToString() = String.Empty Then
                ' Both checks must pass; VB's And evaluates both calls rather than
                ' short-circuiting.
                If Not (usuario_situacao.validaLoginUnico(Session("OperadorID1").ToString()) And usuario_situacao.acessoAdmin(Session("OperadorID1").ToString())) Then
                    Response.Redirect("~/Login.aspx")
                End If
            Else
                Response.Redirect("~/Login.aspx")
            End If
        Catch ex As Exception
            Response.Redirect("~/Login.aspx")
        End Try

        ocorrenciaId = Request("ocoId")
        lb_nu_ocorrencia.Text = Server.HtmlEncode(ocorrenciaId)
        ' Only when both values are numeric does the page enter cancel mode; any other request
        ' falls through to listing the vehicles.
        If IsNumeric(Request("cancelVeicId")) And IsNumeric(Request("vseq")) Then

            veiculoId = Convert.ToInt32(Request("cancelVeicId"))
            veiculoSeq = Convert.ToInt32(Request("vseq"))

            If CancelarVeiculo(ocorrenciaId, veiculoId, veiculoSeq) Then
                div_conteudo.Visible = False
                div_aviso.Visible = True
                div_aviso.Attributes("class") = "col-sm-12 text-center label-success"
                lb_aviso.Text = "Veículo Liberado"
            Else
                div_conteudo.Visible = False
                div_aviso.Visible = True
                div_aviso.Attributes("class") = "col-sm-12 text-center label-warning"
                lb_aviso.Text = "Veículo NÃO Liberado. Entre em contato com o suporte"
            End If

        Else

            If Not ocorrenciaId = String.Empty Then

                Try
                    dr = cl_pesquisa.SelecionaVeiculosOcorrencia(ocorrenciaId)
                    ' With no rows, Rows(0) throws IndexOutOfRangeException, which the Catch below
                    ' turns into the "no vehicles" notice.
                    lb_apelido.Text = dr.Rows(0).Item("OcorrenciaApelido").ToString
                    lb_data.Text = dr.Rows(0).Item("DTHR")
                    lb_telefone.Text = dr.Rows(0).Item("Telefone").ToString
                    GridVeiculos.DataSource = dr
                    GridVeiculos.DataBind()
                Catch ex As IndexOutOfRangeException
                    div_conteudo.Visible = False
                    div_aviso.Visible = True
                    div_aviso.Attributes("class") = "col-sm-12 text-center label-warning"
                    lb_aviso.Text = "NÃO foram encontrados Veículos a liberar na ocorrência nº " & Server.HtmlEncode(ocorrenciaId)
                    ' The back button is hidden because there is no vehicle list to return to.
                    bt_voltar.Visible = False
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' The value 55 is sent to veiculo.cancela_envio_veiculo as a string reason code.
    ''' </summary>
    Enum motivo
        CANCELAMENTO_ADMINISTRATIVO = 55
    End Enum

    ''' <summary>
    ''' The Integer arguments always pass IsNumeric, so only ocorrenciaId decides the result. True
    ''' means the cancel call returned without throwing, because its own result is not examined.
    ''' </summary>
    Private Shared Function CancelarVeiculo(ocorrenciaId As String, veiculoId As Integer, veiculoSeq As Integer) As Boolean
        If IsNumeric(ocorrenciaId) And IsNumeric(veiculoId) And IsNumeric(veiculoSeq) Then
            veiculo.cancela_envio_veiculo(veiculoId.ToString(), veiculoSeq.ToString(), ocorrenciaId, CStr(motivo.CANCELAMENTO_ADMINISTRATIVO))

            Return True
        Else
            Return False
        End If
    End Function

    Protected Sub bt_voltar_Click(sender As Object, e As EventArgs) Handles bt_voltar.Click
        ' ocorrenciaId has already been set again from the query string by Page_Load, which runs
        ' before this handler on postback.
        Response.Redirect("CancelaVeiculo.aspx?ocoId=" & ocorrenciaId)
    End Sub
End Class
