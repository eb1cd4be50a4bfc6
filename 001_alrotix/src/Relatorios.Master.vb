Imports System.Data
Imports COMCRIPTO

Public Class Relatorios
    Inherits System.Web.UI.MasterPage
    ''' <summary>
    ''' Holds the result of each lookup in turn, replaced by each new query in Page_Load.
    ''' </summary>
    Dim dr As DataTable
    Dim strUsuario As String
    Dim strOperador As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Checks run on every load, including postbacks.
        ' Any failure, such as a missing session value, no matching operator row or no
        ' application entry, sends the user to the login page.
        Try
            ' Reads the nickname from the first row of the ID lookup, then looks it up by nickname
            ' to read AcessoTP; only an AcessoTP of 1 passes.
            dr = usuario_seleciona.UsuarioSelecionaID(Session("operadorID1").ToString)
            strOperador = dr.Rows(0).Item("OperadorApelido").ToString
            dr = usuario_seleciona.UsuarioSeleciona(strOperador)
            If Convert.ToInt32(dr.Rows(0).Item("AcessoTP")) <> 1 Then
                Response.Redirect("~/login.aspx")
            End If

            dr.Clear()
            If Session("OperadorID1").ToString IsNot Nothing Then
                dr = usuario_seleciona.UsuarioSelecionaID(Session("OperadorID1").ToString)
                If dr.Rows.Count > 0 Then
                    strUsuario = dr.Rows(0).Item("OperadorApelido").ToString
                    dr.Clear()
                    ' The value kept in Application under this nickname must equal this session's
                    ' sessaoUsuario, or the session is ended.
                    If Session("sessaoUsuario").ToString <> Application(strUsuario).ToString Then
                        ' Once the ID is removed, later loads fail at the first lookup and land in
                        ' the Catch.
                        Session.Remove("OperadorID1")
                        Response.Redirect("~/login.aspx")
                    End If
                End If
            End If
        Catch
            Response.Redirect("~/login.aspx")
        End Try
    End Sub

    Protected Sub lnk_sair_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Runs before Session.Clear, which would remove the operator ID it needs.
        sair.Sair(Convert.ToInt32(Session("OperadorID1")))
        Session.Clear()
        Response.Redirect("~/login.aspx")
    End Sub

End Class
