<%@ Page Title="Configuração do banco de dados" Language="C#" MasterPageFile="~/config.Master" AutoEventWireup="false" Inherits="alrotix.ConfigBD" %>
<asp:Content ID="ContentConfig" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h4>Banco de dados</h4>
    <table>
        <tr>
            <td>Banco:</td>
            <td><asp:Label ID="lbBanco" runat="server" /></td>
        </tr>
        <tr>
            <td>Situação:</td>
            <td><asp:Label ID="lbVersao" runat="server" /></td>
        </tr>
    </table>
    <p>
        <asp:Button ID="btAtualizar" runat="server" Text="Atualizar banco de dados" CssClass="btn" />
    </p>
    <p><asp:Label ID="lbResultado" runat="server" /></p>
    <p>
        <asp:HyperLink ID="lnkContinuar" runat="server" NavigateUrl="~/ConfigCRU/config_municipio.aspx?conf=municipio" Visible="false">Continuar: configurações regionais</asp:HyperLink>
    </p>
</asp:Content>
