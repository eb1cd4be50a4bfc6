Partial Public Class R3EnvioVeiculos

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
    '''dd_unidadeMovel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dd_unidadeMovel As Global.System.Web.UI.WebControls.DropDownList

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
    '''box_unidadeMovel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents box_unidadeMovel As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''bt_todas_unidade control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_todas_unidade As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''bt_insere_unidade control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_insere_unidade As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''bt_remove_unidade control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_remove_unidade As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''bt_nenhuma_unidade control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents bt_nenhuma_unidade As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''box_unidadeMovel_selecionada control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents box_unidadeMovel_selecionada As Global.System.Web.UI.WebControls.ListBox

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
    '''lit_titulo_relatorio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_titulo_relatorio As Global.System.Web.UI.WebControls.Literal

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
    '''UpdateProgressEnvio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents UpdateProgressEnvio As Global.System.Web.UI.UpdateProgress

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
