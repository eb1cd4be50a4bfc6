Option Strict On
Option Explicit On


Partial Public Class frm_Avaliacao_Estruturada

    '''<summary>
    '''Control Head1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''Control form1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Control ScriptManager1.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''Control lnk_solicitante.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_solicitante As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control lnk_paciente.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_paciente As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control lnk_Avalia_Estrut.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_Avalia_Estrut As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control lnk_conduta.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_conduta As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control lnk_conclusao.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_conclusao As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control txt_NumOco.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_NumOco As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Control ddl_Paciente.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddl_Paciente As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Control updt_ambiente.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updt_ambiente As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Control rbd_tp_avalicao.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rbd_tp_avalicao As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Control updt_ddl_sinais.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updt_ddl_sinais As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Control ddl_P01.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddl_P01 As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''Control ddl_P02.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddl_P02 As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''Control ddl_P03.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddl_P03 As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''Control ddl_P04.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddl_P04 As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''Control updt_questionario.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updt_questionario As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Control txt_PA_Inicial.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_PA_Inicial As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control tx_satO2.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tx_satO2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control txt_PA_Final.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_PA_Final As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control txt_FC.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_FC As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control txt_FR.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_FR As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control txt_Glasgow.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_Glasgow As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control txt_Temperatura.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_Temperatura As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control txt_Glicemia.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_Glicemia As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control txt_EscoreTrauma.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_EscoreTrauma As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control updt_confirma.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updt_confirma As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Control lnk_confirma.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_confirma As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control updt_grid.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updt_grid As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Control tb_avaliacao.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tb_avaliacao As Global.System.Web.UI.WebControls.Table

    '''<summary>
    '''Control updt_risco_comprovado.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents updt_risco_comprovado As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''Control chk_classificarisco.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chk_classificarisco As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''Control txt_MSG.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_MSG As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Control lnk_Espera.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_Espera As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control lnk_Fila.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_Fila As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control lnk_Encerramento.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_Encerramento As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Control ddl_Usuario_Conectado.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddl_Usuario_Conectado As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Control lnk_EnviaPara.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_EnviaPara As Global.System.Web.UI.WebControls.LinkButton
End Class
