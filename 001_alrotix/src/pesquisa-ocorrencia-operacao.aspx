<%@ Page Language="C#" AutoEventWireup="false" Inherits="alrotix.pesquisa_ocorrencia_operacao" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Pesquisa de ocorrências (operação)</title>
    <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <div class="topo"><div class="titulo">Pesquisa de ocorrências - operação</div></div>
    <div class="conteudo">
        <div class="caixa">
            <div class="campo">
                <span class="rotulo">Data inicial</span>
                <asp:TextBox ID="txt_Ini_Dia" runat="server" CssClass="num2" MaxLength="2" ToolTip="dia" /> /
                <asp:TextBox ID="txt_Ini_Mes" runat="server" CssClass="num2" MaxLength="2" ToolTip="mês" /> /
                <asp:TextBox ID="txt_Ini_Ano" runat="server" CssClass="num4" MaxLength="4" ToolTip="ano" />
                &nbsp; <span class="rotulo">Data final</span>
                <asp:TextBox ID="txt_Fim_Dia" runat="server" CssClass="num2" MaxLength="2" ToolTip="dia" /> /
                <asp:TextBox ID="txt_Fim_Mes" runat="server" CssClass="num2" MaxLength="2" ToolTip="mês" /> /
                <asp:TextBox ID="txt_Fim_Ano" runat="server" CssClass="num4" MaxLength="4" ToolTip="ano" />
            </div>
            <div class="campo">
                <span class="rotulo">Operador</span>
                <asp:DropDownList ID="ddl_ListaOperador" runat="server" />
            </div>
            <div class="campo">
                <span class="rotulo">Telefone (DDD, número)</span>
                <asp:TextBox ID="txt_telefoneDDD" runat="server" CssClass="num2" MaxLength="3" />
                <asp:TextBox ID="txt_telefoneNM" runat="server" MaxLength="12" />
            </div>
            <div class="campo">
                <span class="rotulo">Nº da ocorrência (4 dígitos)</span>
                <asp:TextBox ID="txt_NM_Oco" runat="server" CssClass="num4" MaxLength="4" />
            </div>
            <div class="campo">
                <asp:LinkButton ID="lnk_pesquisa" runat="server" Text="Pesquisar" CssClass="botao" />
            </div>
        </div>
        <asp:UpdatePanel ID="udpt" runat="server">
            <ContentTemplate>
                <div class="caixa">
                    <asp:Label ID="lbl_InfoRegistro" runat="server" />
                    <table class="grid">
                        <tr><th>Nº</th><th>Data/Hora</th><th>Apelido</th><th>Telefone</th><th>Ficha</th></tr>
                        <asp:Literal ID="grid" runat="server" />
                    </table>
                    <div class="paginacao">
                        <asp:LinkButton ID="lnk_antes" runat="server" Text="&laquo; Anterior" />
                        <span>Página <asp:Label ID="lbl_intNumeroPaginaAtual" runat="server" /> de
                            <asp:Label ID="lbl_intNumeroPaginaTotal" runat="server" /></span>
                        <asp:LinkButton ID="lnk_depois" runat="server" Text="Próxima &raquo;" />
                    </div>
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>
    </div>
    </form>
</body>
</html>
