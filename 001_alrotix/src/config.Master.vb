''' <summary>
''' Master page for the configuration area that picks the heading shown above the content from the
''' conf query-string value. "bd" gives the database connection heading, "municipio" gives the
''' regional settings heading, and any other or missing value gives the generic administrative
''' heading, matching the targets the admin login redirects to.
''' </summary>
Public Class config
    Inherits System.Web.UI.MasterPage

    Protected WithEvents form2 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ContentPlaceHolder1 As Global.System.Web.UI.WebControls.ContentPlaceHolder
    Protected WithEvents litConfigBanner As Global.System.Web.UI.WebControls.Literal

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim conf As String = Request.QueryString("conf")
        If conf = "bd" Then
            Me.litConfigBanner.Text = "<h4 class='text-center'>E-SUS GARVEZO: Configuração de Conexão com o Banco de Dados</h4>"
        ElseIf conf = "municipio" Then
            Me.litConfigBanner.Text = "<h4 class='text-center'>E-SUS GARVEZO: Configurações Regionais</h4>"
        Else
            Me.litConfigBanner.Text = "<h4 class='text-center'>E-SUS GARVEZO: Área Administrativa</h4>"
        End If
    End Sub
End Class
