Option Strict On
Option Explicit On

Partial Public Class R2ChamadasTipo

    '''<summary>
    '''Controle tx_dtInicial.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents tx_dtInicial As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle tx_dtFinal.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents tx_dtFinal As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle DropDownListTipo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents DropDownListTipo As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle box_municipio.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents box_municipio As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''Controle bt_todos_municipio.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents bt_todos_municipio As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle bt_insere_municipio.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents bt_insere_municipio As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle bt_remove_municipio.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents bt_remove_municipio As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle bt_nenhum_municipio.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents bt_nenhum_municipio As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle box_municipio_selecionado.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents box_municipio_selecionado As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''Controle bt_pesquisar.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents bt_pesquisar As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle lb_aviso.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents lb_aviso As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle LiteralCaptionRel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents LiteralCaptionRel As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle lb_periodo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents lb_periodo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle btnExportExcel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents btnExportExcel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle GridRel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents GridRel As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''Controle GridExcel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração do campo do arquivo de design no arquivo code-behind.
    '''</remarks>
    Protected WithEvents GridExcel As Global.System.Web.UI.WebControls.GridView
End Class
