Imports System.Web.UI.WebControls
Imports COMCRIPTO


Public Class Operador_senha
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' One instance per page object; its fctCriptografa result is what gets stored as the new
    ''' password.
    ''' </summary>
    Dim objCripto As New clsCripto
    Dim dr As DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Page.IsPostBack = False Then

            lb_userId.Text = CStr(Session("OperadorID1"))
        End If
    End Sub

    Protected Sub bt_reset_Click(sender As Object, e As EventArgs) Handles bt_reset.Click
        lb_aviso.Visible = False
        ' An empty SelectedValue means no operator was chosen, and this check runs before CInt,
        ' which would throw on an empty string.
        If operador.SelectedValue.Length = 0 Then
            lb_aviso.Text = "Erro: Operador não selecionado"
            lb_aviso.CssClass = "av_erro"
            lb_aviso.Visible = True
        Else
            Dim resp As String
            Dim id As Integer = CInt(operador.SelectedValue)
            ' Every reset stores the same value: the fctCriptografa result for the fixed text
            ' "senha".
            Dim senha As String = objCripto.fctCriptografa("senha")

            Try
                resp = reseta_senha(id, senha)
                lb_aviso.Text = "A senha do Operador " & resp & " foi redefinida com Sucesso!"
                lb_aviso.CssClass = "av_sucesso"

            Catch ex As Exception
                ' Any exception from reseta_senha lands here, including the one raised when the id
                ' matches no row.
                lb_aviso.Text = "OCORREU UM ERRO: " & ex.ToString
                lb_aviso.CssClass = "av_erro"
            End Try

            ' The selection controls are hidden after success and failure alike.
            sel1.Visible = False
            OperadorTp.Visible = False
            sel2.Visible = False
            operador.Visible = False
            bt_reset.Visible = False
            lb_aviso.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Runs the UPDATE first, then reads OperadorApelido from the same row and returns it for the
    ''' message.
    ''' </summary>
    Public Shared Function reseta_senha(id As Integer, senha As String) As String

        Dim cmd As System.Data.Common.DbCommand = Acesso_Dados.CreateCommand
        Dim rs As DataTable
        ' Single quotes are doubled to keep the value inside the SQL literal, and Nothing becomes
        ' an empty string.
        cmd.CommandText = "UPDATE OperadoresDados SET Senha ='" & If(senha, "").Replace("'", "''") & "' WHERE OperadorID =" & id
        Acesso_Dados.ExecuteNoneQuery(cmd)
        cmd.CommandText = "SELECT OperadorApelido FROM OperadoresDados WHERE OperadorID =" & id
        rs = Acesso_Dados.ExecuteReader(cmd)
        ' If no row has this id, Rows(0) throws even though the UPDATE already ran.
        Return rs.Rows(0).Item("OperadorApelido").ToString
    End Function
End Class
