Option Strict On
Option Explicit On

Partial Public Class Operador_senha

    '''<summary>
    '''ScriptManager1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''lb_userId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_userId As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''udpt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents udpt As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lbl_InfoRegistro control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_InfoRegistro As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''sel1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sel1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''OperadorTp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OperadorTp As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lst_OperadorTp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_OperadorTp As Global.System.Web.UI.WebControls.SqlDataSource

    '''<summary>
    '''sel2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sel2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''operador control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents operador As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lst_operadores control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lst_operadores As Global.System.Web.UI.WebControls.SqlDataSource

    '''<summary>
    '''lb_aviso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_aviso As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''bt_reset control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_reset As Global.System.Web.UI.WebControls.Button
End Class
