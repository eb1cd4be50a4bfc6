<%@ Page Language="C#" AutoEventWireup="false" Inherits="alrotix.frm_Avaliacao_Estruturada" %>
<%-- Structured evaluation of a victim of the occurrence held in Session("OcorrenciaID") (set by
     frm_Solicitante.aspx, or on first load by ?OcorrenciaID=N). Handlers use Handles, except txPAchange (wired on txt_PA_Inicial).
     UpdatePanels the code calls .Update() on are Conditional. Client scripts: jQuery, select2,
     jQuery Masked Input and jScrollPane, copied from npm to ~/lib/ by 001_alrotix/copy-lib.sh. --%>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server" id="Head1">
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Avaliação estruturada</title>
    <link href="~/css/site.css" rel="stylesheet" type="text/css" runat="server" />
    <link href="~/lib/select2/select2.min.css" rel="stylesheet" type="text/css" runat="server" />
    <link href="~/lib/jscrollpane/jquery.jscrollpane.css" rel="stylesheet" type="text/css" runat="server" />
    <style type="text/css">
        .abas { background: #e8eef5; border-bottom: 1px solid #c5d3e3; padding: 6px 16px; }
        .abas a { margin-right: 14px; color: #1d4a78; text-decoration: none; }
        .abas a.ativa { font-weight: bold; text-decoration: underline; }
        .abas a[disabled], .abas a.aspNetDisabled { color: #999; }
        .questoes { overflow: hidden; }
        .questoes > div { float: left; margin: 0 14px 8px 0; }
        .questoes select { min-width: 200px; }
        .sinais .campo label { min-width: 150px; }
        .sinais input[type=text] { width: 70px; }
        .scroll-tb { height: 220px; overflow: auto; }
        .tb-avaliacao, .tb-avaliacao-cab { border-collapse: collapse; table-layout: fixed; }
        .tb-avaliacao td, .tb-avaliacao-cab th { border: 1px solid #bbb; padding: 3px 4px; width: 60px; font-size: 12px; word-wrap: break-word; }
        .tb-avaliacao-cab th { background: #e8eef5; }
        .lista-horizontal td { padding-right: 12px; }
        .acoes-oco .campo textarea { width: 420px; height: 50px; vertical-align: top; }
    </style>
</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server">
        <Scripts>
            <asp:ScriptReference Path="lib/jquery/jquery.min.js" />
            <asp:ScriptReference Path="lib/select2/select2.min.js" />
            <asp:ScriptReference Path="lib/jquery.maskedinput/jquery.maskedinput.js" />
            <asp:ScriptReference Path="lib/jquery-mousewheel/jquery.mousewheel.js" />
            <asp:ScriptReference Path="lib/jscrollpane/jquery.jscrollpane.min.js" />
        </Scripts>
    </asp:ScriptManager>

    <div class="topo"><div class="titulo">Ocorrência - Avaliação estruturada</div></div>
    <div class="abas">
        <asp:LinkButton ID="lnk_solicitante" runat="server" Text="Solicitante" />
        <asp:LinkButton ID="lnk_paciente" runat="server" Text="Paciente" />
        <asp:LinkButton ID="lnk_Avalia_Estrut" runat="server" Text="Avaliação estruturada" CssClass="ativa" />
        <asp:LinkButton ID="lnk_conduta" runat="server" Text="Conduta" />
        <asp:LinkButton ID="lnk_conclusao" runat="server" Text="Conclusão" />
    </div>

    <div class="conteudo">
        <div class="caixa">
            <div class="campo">
                <span class="rotulo">Ocorrência nº</span> <asp:Label ID="txt_NumOco" runat="server" Font-Bold="true" />
            </div>
            <div class="campo">
                <span class="rotulo">Paciente</span>
                <asp:DropDownList ID="ddl_Paciente" runat="server" AutoPostBack="true" />
            </div>
        </div>

        <div class="caixa">
            <h2>Avaliação</h2>
            <asp:UpdatePanel ID="updt_ambiente" runat="server">
                <ContentTemplate>
                    <div class="campo">
                        <span class="rotulo">Tipo de avaliação</span>
                        <asp:RadioButtonList ID="rbd_tp_avalicao" runat="server" AutoPostBack="true"
                            RepeatDirection="Horizontal" RepeatLayout="Flow">
                            <asp:ListItem Value="1" Text="D - A distância" Selected="True" />
                            <asp:ListItem Value="2" Text="L - No local" />
                            <asp:ListItem Value="3" Text="T - Em transporte" />
                        </asp:RadioButtonList>
                    </div>
                </ContentTemplate>
            </asp:UpdatePanel>

            <asp:UpdatePanel ID="updt_ddl_sinais" runat="server" UpdateMode="Conditional">
                <ContentTemplate>
                    <div class="questoes">
                        <div><label>Situação da vítima</label><br /><asp:ListBox ID="ddl_P01" runat="server" SelectionMode="Single" Rows="1" /></div>
                        <div><label>Tipo da vítima</label><br /><asp:ListBox ID="ddl_P02" runat="server" SelectionMode="Single" Rows="1" /></div>
                        <div><label>Mecanismo</label><br /><asp:ListBox ID="ddl_P03" runat="server" SelectionMode="Single" Rows="1" /></div>
                        <div><label>Local da cena</label><br /><asp:ListBox ID="ddl_P04" runat="server" SelectionMode="Single" Rows="1" /></div>
                    </div>
                </ContentTemplate>
            </asp:UpdatePanel>

            <asp:UpdatePanel ID="updt_questionario" runat="server" UpdateMode="Conditional">
                <ContentTemplate>
                    <div class="sinais colunas">
                        <div>
                            <div class="campo"><asp:Label runat="server" AssociatedControlID="txt_PA_Inicial" Text="PA inicial" />
                                <asp:TextBox ID="txt_PA_Inicial" runat="server" AutoPostBack="true" OnTextChanged="txPAchange" /></div>
                            <div class="campo"><asp:Label runat="server" AssociatedControlID="tx_satO2" Text="SatO2 (%)" />
                                <asp:TextBox ID="tx_satO2" runat="server" /></div>
                            <div class="campo"><asp:Label runat="server" AssociatedControlID="txt_PA_Final" Text="PA final" />
                                <asp:TextBox ID="txt_PA_Final" runat="server" /></div>
                        </div>
                        <div>
                            <div class="campo"><asp:Label runat="server" AssociatedControlID="txt_FC" Text="FC" />
                                <asp:TextBox ID="txt_FC" runat="server" /></div>
                            <div class="campo"><asp:Label runat="server" AssociatedControlID="txt_FR" Text="FR" />
                                <asp:TextBox ID="txt_FR" runat="server" /></div>
                            <div class="campo"><asp:Label runat="server" AssociatedControlID="txt_Glasgow" Text="Glasgow" />
                                <asp:TextBox ID="txt_Glasgow" runat="server" /></div>
                        </div>
                        <div>
                            <div class="campo"><asp:Label runat="server" AssociatedControlID="txt_Temperatura" Text="Temperatura" />
                                <asp:TextBox ID="txt_Temperatura" runat="server" /></div>
                            <div class="campo"><asp:Label runat="server" AssociatedControlID="txt_Glicemia" Text="Glicemia" />
                                <asp:TextBox ID="txt_Glicemia" runat="server" /></div>
                            <div class="campo"><asp:Label runat="server" AssociatedControlID="txt_EscoreTrauma" Text="Escore de trauma" />
                                <asp:TextBox ID="txt_EscoreTrauma" runat="server" /></div>
                        </div>
                    </div>
                </ContentTemplate>
            </asp:UpdatePanel>

            <asp:UpdatePanel ID="updt_confirma" runat="server">
                <ContentTemplate>
                    <div class="campo"><asp:LinkButton ID="lnk_confirma" runat="server" Text="Confirmar avaliação" CssClass="botao" /></div>
                </ContentTemplate>
            </asp:UpdatePanel>
        </div>

        <div class="caixa">
            <h2>Avaliações registradas</h2>
            <table class="tb-avaliacao-cab">
                <tr><th>Tipo</th><th>Situação</th><th>Tipo vítima</th><th>Mecanismo</th><th>Local cena</th><th>PA ini.</th><th>FC</th><th>SatO2</th><th>FR</th><th>Glasgow</th><th>Temp.</th><th>Glicemia</th><th>Escore trauma</th></tr>
            </table>
            <asp:UpdatePanel ID="updt_grid" runat="server" UpdateMode="Conditional">
                <Triggers>
                    <asp:AsyncPostBackTrigger ControlID="ddl_Paciente" EventName="SelectedIndexChanged" />
                </Triggers>
                <ContentTemplate>
                    <div class="scroll-tb">
                        <asp:Table ID="tb_avaliacao" runat="server" CssClass="tb-avaliacao" />
                    </div>
                </ContentTemplate>
            </asp:UpdatePanel>
        </div>

        <div class="caixa">
            <h2>Risco comprovado</h2>
            <asp:UpdatePanel ID="updt_risco_comprovado" runat="server" UpdateMode="Conditional">
                <ContentTemplate>
                    <asp:RadioButtonList ID="chk_classificarisco" runat="server" Enabled="false"
                        DataSourceID="lst_risco" DataTextField="RISCODS" DataValueField="RISCOCOD"
                        RepeatDirection="Horizontal" CssClass="lista-horizontal" />
                    <asp:SqlDataSource ID="lst_risco" runat="server"
                        ConnectionString="<%$ ConnectionStrings:SQLConnectionString %>"
                        ProviderName="System.Data.SqlClient"
                        SelectCommand="SELECT RISCOCOD, RISCODS FROM CLASSIFICACAO_RISCO WHERE NOT (ISNULL(REGSISTEMA, 0) = 1) ORDER BY SEQ" />
                </ContentTemplate>
            </asp:UpdatePanel>
        </div>

        <div class="caixa acoes-oco">
            <h2>Encaminhamento</h2>
            <div class="campo">
                <asp:Label runat="server" AssociatedControlID="txt_MSG" Text="Mensagem" CssClass="rotulo" />
                <asp:TextBox ID="txt_MSG" runat="server" TextMode="MultiLine" />
            </div>
            <div class="campo">
                <asp:LinkButton ID="lnk_Espera" runat="server" Text="Em espera" CssClass="botao" />
                <asp:LinkButton ID="lnk_Fila" runat="server" Text="Enviar para a fila" CssClass="botao" />
                <asp:LinkButton ID="lnk_Encerramento" runat="server" Text="Encerrar ocorrência" CssClass="botao" />
            </div>
            <div class="campo">
                <span class="rotulo">Enviar para</span>
                <asp:DropDownList ID="ddl_Usuario_Conectado" runat="server" />
                <asp:LinkButton ID="lnk_EnviaPara" runat="server" Text="Enviar" CssClass="botao" />
            </div>
        </div>
    </div>

    <script type="text/javascript">
        // First load: the same widgets the code registers again after its partial updates.
        $(function () {
            $('select').select2();
            $('#txt_PA_Inicial').mask('99/99?9', { completed: function () { this.mask('999/99?9'); } });
            $('#txt_PA_Final').mask('99/?99');
            $('#txt_Temperatura').mask('99,9');
            $('.scroll-tb').jScrollPane({ animateTo: true });
        });
    </script>
    </form>
</body>
</html>
