Option Strict On
Option Explicit On


Partial Public Class CancelaVeiculo

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''div_conteudo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_conteudo As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''lb_data control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_data As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_apelido control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_apelido As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_nu_ocorrencia control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_nu_ocorrencia As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_telefone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_telefone As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''GridVeiculos control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GridVeiculos As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''div_aviso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents div_aviso As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''bt_voltar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_voltar As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lb_aviso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_aviso As Global.System.Web.UI.WebControls.Label
End Class
