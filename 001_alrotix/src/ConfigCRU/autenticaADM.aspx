<%@ Page Title="Acesso administrativo" Language="C#" MasterPageFile="~/config.Master" AutoEventWireup="false" Inherits="alrotix.autenticaADM" %>
<asp:Content ID="ContentAutentica" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h4>Acesso administrativo</h4>
    <table>
        <tr>
            <td>Usuário</td>
            <td><asp:TextBox ID="txUser" runat="server" CssClass="form-control" MaxLength="50" /></td>
        </tr>
        <tr>
            <td>Senha</td>
            <td><asp:TextBox ID="txSenha" runat="server" CssClass="form-control" TextMode="Password" MaxLength="50" /></td>
        </tr>
        <tr>
            <td></td>
            <td><asp:Button ID="btEntrar" runat="server" Text="Entrar" CssClass="btn" /></td>
        </tr>
    </table>
    <asp:Label ID="lbErro" runat="server" CssClass="erro" />
</asp:Content>
