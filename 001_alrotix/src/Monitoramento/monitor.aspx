<%@ Page Language="C#" AutoEventWireup="true" Inherits="alrotix.monitor" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server" id="Head1">
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Monitoramento</title>
    <link href="../css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:HiddenField ID="HiddenFieldidUser" runat="server" />
    <div class="topo">
        <div class="acoes">
            <asp:LinkButton ID="LinkButton1" runat="server" OnClick="LinkButton1_Click" Text="Alterar senha" />
            <asp:LinkButton ID="lnk_sair" runat="server" OnClick="lnk_sair_Click" Text="Sair" />
        </div>
        <div class="titulo">Monitoramento de ocorrências</div>
        <div class="info">
            <span>Regional: <asp:Label ID="lbl_Regiao" runat="server" /></span>
            <span>Versão: <asp:Label ID="lbl_Versao" runat="server" /></span>
            <span>IP: <asp:Label ID="lbl_ip" runat="server" /></span>
            <span>Operador: <asp:Label ID="lbl_operador" runat="server" /></span>
            <span>Último acesso: <asp:Label ID="lbl_ultimoacesso" runat="server" /></span>
        </div>
    </div>
    <div class="conteudo">
        <div class="caixa">
            <asp:Button ID="BtPosOco" runat="server" OnClick="BtPosOco_Click" Text="Posição das ocorrências" CssClass="botao" />
        </div>
        <div class="caixa">
            <h2>Ocorrências encerradas</h2>
            <asp:UpdatePanel ID="UpdatePanelConsult" runat="server">
                <ContentTemplate>
                    <div class="campo">
                        <span class="rotulo">Origem</span>
                        <asp:DropDownList ID="orig_list" runat="server" />
                    </div>
                    <div class="campo">
                        <span class="rotulo">Período (dd/mm/aaaa)</span>
                        <asp:TextBox ID="txt_dtInicio" runat="server" CssClass="data" MaxLength="10" />
                        a
                        <asp:TextBox ID="txt_dtFinal" runat="server" CssClass="data" MaxLength="10" />
                        <asp:Button ID="btPesquisa" runat="server" OnClick="btPesquisa_Click" Text="Pesquisar" CssClass="botao" />
                    </div>
                    <asp:Label ID="lbl_alerta" runat="server" CssClass="alerta" />
                    <asp:GridView ID="Listar_GridView" runat="server" AutoGenerateColumns="false" AllowPaging="true"
                        PageSize="10" OnPageIndexChanging="page" CssClass="grid" PagerStyle-CssClass="pager"
                        EmptyDataText="Nenhuma ocorrência encontrada.">
                        <Columns>
                            <asp:BoundField DataField="OcorrenciaID" HeaderText="Ocorrência" />
                            <asp:BoundField DataField="DtHr" HeaderText="Data/Hora" DataFormatString="{0:dd/MM/yyyy HH:mm:ss}" />
                            <asp:BoundField DataField="Telefone" HeaderText="Telefone" />
                            <asp:BoundField DataField="OcorrenciaApelido" HeaderText="Apelido" />
                        </Columns>
                    </asp:GridView>
                </ContentTemplate>
            </asp:UpdatePanel>
        </div>
        <div class="caixa">
            <h2>Relatório de monitoramento</h2>
            <div class="campo">
                <span class="rotulo">Período (dd/mm/aaaa)</span>
                <asp:TextBox ID="txt_dtInicio_rel" runat="server" CssClass="data" MaxLength="10" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidatorDataIniRel" runat="server" ControlToValidate="txt_dtInicio_rel"
                    ErrorMessage="Informe a data inicial" Text="*" CssClass="validador" ValidationGroup="relatorio" />
                a
                <asp:TextBox ID="txt_dtFinal_rel" runat="server" CssClass="data" MaxLength="10" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidatorDataFimRel" runat="server" ControlToValidate="txt_dtFinal_rel"
                    ErrorMessage="Informe a data final" Text="*" CssClass="validador" ValidationGroup="relatorio" />
                <asp:Button ID="btnPesquisaRel" runat="server" OnClick="btnPesquisaRel_Click" Text="Gerar relatório"
                    CssClass="botao" ValidationGroup="relatorio" />
            </div>
        </div>
    </div>
    </form>
</body>
</html>
