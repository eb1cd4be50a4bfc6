Option Strict On
Option Explicit On


Partial Public Class R1ChamadasRecebidas

    '''<summary>
    '''tx_dtInicial control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tx_dtInicial As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tx_dtFinal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tx_dtFinal As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''box_municipio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents box_municipio As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''bt_todos_municipio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_todos_municipio As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''bt_insere_municipio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_insere_municipio As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''bt_remove_municipio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_remove_municipio As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''bt_nenhum_municipio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_nenhum_municipio As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''box_municipio_selecionado control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents box_municipio_selecionado As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''bt_pesquisar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_pesquisar As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lb_aviso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_aviso As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lb_periodo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lb_periodo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnExportExcel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnExportExcel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''GridRel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GridRel As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''GridExcel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GridExcel As Global.System.Web.UI.WebControls.GridView
End Class
