Option Strict On
Option Explicit On


Partial Public Class ficha_ocorrenciaM

    '''<summary>
    '''lbl_dataEmissao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_dataEmissao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_horaEmissao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_horaEmissao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_operador control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_operador As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_numOcorrencia control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_numOcorrencia As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_qtVitima control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_qtVitima As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_DtHrInicio control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_DtHrInicio As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_DtHrTermino control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_DtHrTermino As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_ClassRisco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_ClassRisco As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_tipoOco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_tipoOco As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_motivoOco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_motivoOco As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_nomeSolicitante control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_nomeSolicitante As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_lograOco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_lograOco As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_bairroOco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_bairroOco As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_cidadeOco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_cidadeOco As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_cepOco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_cepOco As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_refOco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_refOco As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_tipoLigacao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_tipoLigacao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_telSolicitante control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_telSolicitante As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_origemLigacao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_origemLigacao As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_queixa control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_queixa As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lit_tbVitima control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_tbVitima As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_AvNaoEstr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_AvNaoEstr As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_AvEstruturada control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_AvEstruturada As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_decTecnica control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_decTecnica As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_conclusao control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_conclusao As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_movVeiculo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_movVeiculo As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lit_movOcorrencia control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lit_movOcorrencia As Global.System.Web.UI.WebControls.Literal
End Class
