Partial Public Class monitor

    '''<summary>
    '''Controle Head1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''Controle form1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Controle ScriptManager1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''Controle lbl_Regiao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents lbl_Regiao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_Versao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents lbl_Versao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_ip.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents lbl_ip As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_ultimoacesso.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents lbl_ultimoacesso As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_operador.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents lbl_operador As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle LinkButton1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents LinkButton1 As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controle lnk_sair.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents lnk_sair As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Controle BtPosOco.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents BtPosOco As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle lbl_alerta.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents lbl_alerta As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle orig_list.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents orig_list As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Controle txt_dtInicio.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents txt_dtInicio As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle txt_dtFinal.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents txt_dtFinal As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle btPesquisa.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents btPesquisa As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle Listar_GridView.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents Listar_GridView As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''Controle UpdatePanelConsult.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents UpdatePanelConsult As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Controle txt_dtInicio_rel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents txt_dtInicio_rel As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle txt_dtFinal_rel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents txt_dtFinal_rel As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Controle btnPesquisaRel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents btnPesquisaRel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle RequiredFieldValidatorDataIniRel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorDataIniRel As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle RequiredFieldValidatorDataFimRel.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents RequiredFieldValidatorDataFimRel As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''Controle HiddenFieldidUser.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração de campo de Modificador para Protegido para mover o campo para o arquivo de designer de código.
    '''</remarks>
    Protected WithEvents HiddenFieldidUser As Global.System.Web.UI.WebControls.HiddenField
End Class
