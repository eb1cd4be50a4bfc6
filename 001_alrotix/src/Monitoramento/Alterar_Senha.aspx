<%@ Page Language="C#" AutoEventWireup="true" Inherits="alrotix.Alterar_Senha" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server" id="Head1">
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Alterar senha</title>
    <link href="../css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:HiddenField ID="HiddenFieldidUser" runat="server" />
    <div class="topo">
        <div class="acoes">
            <asp:LinkButton ID="lnk_home" runat="server" OnClick="lnk_home_Click" CausesValidation="false" Text="Monitoramento" />
            <asp:LinkButton ID="lnk_sair" runat="server" OnClick="lnk_sair_Click" CausesValidation="false" Text="Sair" />
        </div>
        <div class="titulo">Alterar senha</div>
        <div class="info">
            <span>Regional: <asp:Label ID="lbl_Regiao" runat="server" /></span>
            <span>Versão: <asp:Label ID="lbl_Versao" runat="server" /></span>
            <span>IP: <asp:Label ID="lbl_ip" runat="server" /></span>
            <span>Operador: <asp:Label ID="lbl_operador" runat="server" /></span>
            <span>Último acesso: <asp:Label ID="lbl_ultimoacesso" runat="server" /></span>
        </div>
    </div>
    <div class="conteudo">
        <asp:UpdatePanel ID="udpt" runat="server">
            <ContentTemplate>
                <div class="caixa login">
                    <asp:Label ID="lb_aviso" runat="server" Visible="false" />
                    <div class="campo">
                        <asp:Label ID="lb01" runat="server" AssociatedControlID="tx_senha" Text="Senha atual" CssClass="rotulo" />
                        <asp:TextBox ID="tx_senha" runat="server" TextMode="Password" CssClass="txt" MaxLength="50" />
                        <asp:RequiredFieldValidator ID="senhaValidator" runat="server" ControlToValidate="tx_senha"
                            ErrorMessage="Informe a senha atual" Text="*" CssClass="validador" ValidationGroup="senha" />
                        <asp:Label ID="err_senha" runat="server" Visible="false" CssClass="erro" />
                    </div>
                    <div class="campo">
                        <asp:Label ID="lb02" runat="server" AssociatedControlID="tx_novaSenha1" Text="Nova senha" CssClass="rotulo" />
                        <asp:TextBox ID="tx_novaSenha1" runat="server" TextMode="Password" CssClass="txt" MaxLength="50" />
                        <asp:RequiredFieldValidator ID="nova1Validator" runat="server" ControlToValidate="tx_novaSenha1"
                            ErrorMessage="Informe a nova senha" Text="*" CssClass="validador" ValidationGroup="senha" />
                        <asp:Label ID="err_tamanho" runat="server" Visible="false" CssClass="erro" />
                    </div>
                    <div class="campo">
                        <asp:Label ID="lb03" runat="server" AssociatedControlID="tx_novaSenha2" Text="Repita a nova senha" CssClass="rotulo" />
                        <asp:TextBox ID="tx_novaSenha2" runat="server" TextMode="Password" CssClass="txt" MaxLength="50" />
                        <asp:RequiredFieldValidator ID="nova2Validator" runat="server" ControlToValidate="tx_novaSenha2"
                            ErrorMessage="Repita a nova senha" Text="*" CssClass="validador" ValidationGroup="senha" />
                        <asp:CompareValidator ID="novaSenhaCompare" runat="server" ControlToValidate="tx_novaSenha2"
                            ControlToCompare="tx_novaSenha1" Operator="Equal" Type="String" Display="Dynamic"
                            ErrorMessage="As senhas não conferem" Text="As senhas não conferem" CssClass="validador" ValidationGroup="senha" />
                    </div>
                    <div class="campo">
                        <asp:Button ID="bt_salvar" runat="server" OnClick="bt_salvar_Click" Text="Salvar" CssClass="botao" ValidationGroup="senha" />
                        <asp:Button ID="bt_cancelar" runat="server" OnClick="bt_cancelar_Click" Text="Limpar" CssClass="botao" CausesValidation="false" />
                    </div>
                    <asp:Label ID="lb_rodape" runat="server" />
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>
    </div>
    </form>
</body>
</html>
