Partial Public Class pesquisa_ocorrencia

    '''<summary>
    '''ScriptManager1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    '''<summary>
    '''txt_Ini_Dia control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_Ini_Dia As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_Ini_Mes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_Ini_Mes As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_Ini_Ano control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_Ini_Ano As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_Fim_Dia control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_Fim_Dia As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_Fim_Mes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_Fim_Mes As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_Fim_Ano control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_Fim_Ano As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ddl_ListaOperador control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddl_ListaOperador As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''txt_telefoneDDD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_telefoneDDD As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_telefoneNM control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_telefoneNM As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txt_NM_Oco control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txt_NM_Oco As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lnk_pesquisa control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_pesquisa As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''udpt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents udpt As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''lbl_InfoRegistro control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_InfoRegistro As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''grid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grid As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''lnk_antes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_antes As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lbl_intNumeroPaginaAtual control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_intNumeroPaginaAtual As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lbl_intNumeroPaginaTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lbl_intNumeroPaginaTotal As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lnk_depois control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnk_depois As Global.System.Web.UI.WebControls.LinkButton
End Class
