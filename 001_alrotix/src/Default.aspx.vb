Partial Public Class [Default]
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The handoff opens the monitor only for the operator this session signed in as.
        If Request.QueryString("operadorID1") Is Nothing OrElse Request.QueryString("operadorID1").Trim = "" OrElse
            Request.QueryString("operadorID1").Trim <> CStr(Session("OperadorID1")) OrElse Not usuario_situacao.validaLoginUnico(CStr(Session("OperadorID1"))) Then
            Response.Redirect("~/login.aspx")
        Else
            Session("operadorID1") = Request.QueryString("operadorID1").Trim
            Response.Redirect("monitor.aspx")
        End If

    End Sub

End Class
