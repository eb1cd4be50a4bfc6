Partial Public Class relatorio

    '''<summary>
    '''Controle Head1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''Controle form1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Controle ScriptManager1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''Controle lbl_Regiao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected lbl_Regiao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_Versao.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected lbl_Versao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_ip.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected lbl_ip As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_ultimoacesso.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected lbl_ultimoacesso As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_operador.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected lbl_operador As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle ButtonConsulta.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected ButtonConsulta As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Controle labelnow.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected labelnow As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle LiteralCabecalho.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected LiteralCabecalho As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Controle ExportartDiv.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected ExportartDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Controle GridViewRecurso.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected GridViewRecurso As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''Controle GridViewFaixa.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected GridViewFaixa As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''Controle GridViewSexo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected GridViewSexo As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''Controle GridViewMotivo.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected GridViewMotivo As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''Controle GridViewPerfil.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected GridViewPerfil As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''Controle btnExportar.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected btnExportar As Global.System.Web.UI.WebControls.Button
End Class
