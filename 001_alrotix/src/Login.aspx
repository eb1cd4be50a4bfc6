<%@ Page Language="C#" AutoEventWireup="false" Inherits="alrotix.Login1" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server" id="Head1">
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Acesso</title>
    <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <%-- Not in the designer: Mono's static ScriptManager.RegisterClientScriptBlock(Page, ...) registers
         nothing on a page without a ScriptManager, and the sign-in alerts go through it. --%>
    <asp:ScriptManager ID="ScriptManagerLogin" runat="server" EnablePartialRendering="false" />
    <div class="topo">
        <div class="titulo">alrotix - Regulação Médica de Urgência</div>
        <div class="info">
            <span>Versão: <asp:Label ID="lbl_Versao" runat="server" /></span>
            <span>Data: <asp:Label ID="lbl_data" runat="server" /></span>
            <span>Regional: <asp:Label ID="txtRegional" runat="server" /></span>
            <span>IP: <asp:Label ID="lbl_ip" runat="server" /></span>
            <span>Servidor: <asp:Label ID="lbArquitetura" runat="server" /></span>
        </div>
    </div>
    <div class="conteudo colunas">
        <div>
            <div class="caixa login">
                <h2>Acesso ao sistema</h2>
                <div class="campo">
                    <asp:Label ID="lb_user" runat="server" AssociatedControlID="txtUsuario" Text="Usuário" CssClass="rotulo" />
                    <asp:TextBox ID="txtUsuario" runat="server" CssClass="txt" MaxLength="50" />
                    <asp:RequiredFieldValidator ID="RequiredUser" runat="server" ControlToValidate="txtUsuario"
                        ErrorMessage="Informe o usuário" Text="*" CssClass="validador" ValidationGroup="login" />
                </div>
                <div class="campo">
                    <asp:Label ID="lb_senha" runat="server" AssociatedControlID="txtSenha" Text="Senha" CssClass="rotulo" />
                    <asp:TextBox ID="txtSenha" runat="server" TextMode="Password" CssClass="txt" MaxLength="50" />
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtSenha"
                        ErrorMessage="Informe a senha" Text="*" CssClass="validador" ValidationGroup="login" />
                </div>
                <div class="campo">
                    <asp:Button ID="lnkEntrar" runat="server" Text="Entrar" CssClass="botao" ValidationGroup="login" />
                </div>
            </div>
            <div class="caixa">
                <h2>Hoje</h2>
                <table class="contadores">
                    <tr><td>Ligações</td><td class="valor"><asp:Label ID="lbl_Estat_Ligacoes" runat="server" /></td></tr>
                    <tr><td>Trotes</td><td class="valor"><asp:Label ID="lbl_Estat_Trotes" runat="server" /></td></tr>
                    <tr><td>Tempo de resposta</td><td class="valor"><asp:Label ID="lbl_Esta_TempoResposta" runat="server" /></td></tr>
                    <tr><td>Tempo TARM</td><td class="valor"><asp:Label ID="lbl_Estat_Tempo_TARM" runat="server" /></td></tr>
                    <tr><td>Tempo médico regulador</td><td class="valor"><asp:Label ID="lbl_Estat_Tempo_MR" runat="server" /></td></tr>
                </table>
                <a href="painel_Tempo.aspx">Painel de tempos</a>
            </div>
        </div>
        <div>
            <asp:Literal ID="lit_alertaFirefox" runat="server" />
            <div class="caixa">
                <h2><asp:LinkButton ID="LinkButton1" runat="server" CausesValidation="false" Text="Notícias" /></h2>
                <table class="noticias">
                    <asp:Literal ID="lt_noticia" runat="server" />
                </table>
                <asp:LinkButton ID="LinkButton8" runat="server" CausesValidation="false" Text="Atualizar" />
            </div>
        </div>
    </div>
    </form>
</body>
</html>
