<%@ Page Language="C#" AutoEventWireup="true" Inherits="alrotix.relatorio" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server" id="Head1">
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Relatório de monitoramento</title>
    <link href="../css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <div class="topo">
        <div class="acoes"><a href="monitor.aspx">Voltar ao monitoramento</a></div>
        <div class="titulo">Relatório de monitoramento</div>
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
            <asp:Button ID="ButtonConsulta" runat="server" OnClick="Button1_Click" Text="Nova consulta" CssClass="botao" />
            <asp:Button ID="btnExportar" runat="server" OnClick="btnExportar_Click" Text="Exportar para Excel" CssClass="botao" />
        </div>
        <div class="caixa">
            <div><asp:Literal ID="labelnow" runat="server" /></div>
            <h2><asp:Literal ID="LiteralCabecalho" runat="server" /></h2>
            <div id="ExportartDiv" runat="server">
                <h2>Recursos</h2>
                <asp:GridView ID="GridViewRecurso" runat="server" CssClass="grid" EmptyDataText="Sem dados no período." />
                <h2>Faixa etária</h2>
                <asp:GridView ID="GridViewFaixa" runat="server" CssClass="grid" EmptyDataText="Sem dados no período." />
                <h2>Sexo</h2>
                <asp:GridView ID="GridViewSexo" runat="server" CssClass="grid" EmptyDataText="Sem dados no período." />
                <h2>Motivo</h2>
                <asp:GridView ID="GridViewMotivo" runat="server" CssClass="grid" EmptyDataText="Sem dados no período." />
                <h2>Perfil</h2>
                <asp:GridView ID="GridViewPerfil" runat="server" CssClass="grid" EmptyDataText="Sem dados no período." />
            </div>
        </div>
    </div>
    </form>
</body>
</html>
