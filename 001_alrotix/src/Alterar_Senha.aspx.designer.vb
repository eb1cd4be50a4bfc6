Option Strict On
Option Explicit On


Partial Public Class Alterar_Senha

    '''<summary>
    '''Head1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ScriptManager1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''lbl_Regiao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_Regiao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_Versao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_Versao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_ip control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_ip As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_ultimoacesso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_ultimoacesso As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_operador control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_operador As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lnk_home control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_home As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnk_sair control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_sair As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''HiddenFieldidUser control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HiddenFieldidUser As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''udpt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents udpt As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lb01 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb01 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''tx_senha control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tx_senha As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''err_senha control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents err_senha As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''senhaValidator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents senhaValidator As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''lb02 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb02 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''tx_novaSenha1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tx_novaSenha1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''nova1Validator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents nova1Validator As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''err_tamanho control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents err_tamanho As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_aviso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_aviso As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb03 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb03 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''tx_novaSenha2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tx_novaSenha2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''nova2Validator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents nova2Validator As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''novaSenhaCompare control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents novaSenhaCompare As Global.System.Web.UI.WebControls.CompareValidator

    '''<summary>
    '''bt_salvar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_salvar As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''bt_cancelar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_cancelar As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lb_rodape control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_rodape As Global.System.Web.UI.WebControls.Label
End Class
