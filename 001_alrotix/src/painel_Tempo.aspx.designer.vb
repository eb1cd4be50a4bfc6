Partial Public Class painel_tempo

    '''<summary>
    '''Controle form1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Controle lbl_Estat_Ligacoes.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lbl_Estat_Ligacoes As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_Estat_Trotes.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lbl_Estat_Trotes As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_Esta_TempoResposta.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lbl_Esta_TempoResposta As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_Estat_Tempo_TARM.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lbl_Estat_Tempo_TARM As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle lbl_Estat_Tempo_MR.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Para modificar, mova a declaração de campo do arquivo de design do campo ao arquivo code-behind.
    '''</remarks>
    Protected WithEvents lbl_Estat_Tempo_MR As Global.System.Web.UI.WebControls.Label
End Class
