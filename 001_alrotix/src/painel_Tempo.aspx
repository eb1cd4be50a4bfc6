<%@ Page Language="C#" AutoEventWireup="false" Inherits="alrotix.painel_tempo" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <meta http-equiv="refresh" content="60" />
    <title>alrotix - Painel de tempos</title>
    <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <div class="topo"><div class="titulo">Painel de tempos - hoje</div></div>
    <div class="conteudo">
        <div class="caixa painel">
            <table class="contadores">
                <tr><td>Ligações</td><td class="valor"><asp:Label ID="lbl_Estat_Ligacoes" runat="server" /></td></tr>
                <tr><td>Trotes</td><td class="valor"><asp:Label ID="lbl_Estat_Trotes" runat="server" /></td></tr>
                <tr><td>Tempo de resposta</td><td class="valor"><asp:Label ID="lbl_Esta_TempoResposta" runat="server" /></td></tr>
                <tr><td>Tempo TARM</td><td class="valor"><asp:Label ID="lbl_Estat_Tempo_TARM" runat="server" /></td></tr>
                <tr><td>Tempo médico regulador</td><td class="valor"><asp:Label ID="lbl_Estat_Tempo_MR" runat="server" /></td></tr>
            </table>
        </div>
        <a href="login.aspx">Acesso ao sistema</a>
    </div>
    </form>
</body>
</html>
