Partial Public Class [Default]
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        If Request.QueryString("operadorID1") Is Nothing OrElse Request.QueryString("operadorID1").Trim = "" Then
            Response.Redirect("~/login.aspx")
        Else
            Session("operadorID1") = Request.QueryString("operadorID1").Trim
            Response.Redirect("monitor.aspx")
        End If

    End Sub

End Class
