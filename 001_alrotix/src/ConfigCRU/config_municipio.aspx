<%@ Page Title="Configurações regionais" Language="C#" MasterPageFile="~/config.Master" AutoEventWireup="false" Inherits="alrotix.config_municipio" %>
<asp:Content ID="ContentMunicipio" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h4>Município da central</h4>
    <p>Configuração atual: <asp:Label ID="lbAtual" runat="server" /></p>
    <table>
        <tr>
            <td>Estado</td>
            <td><asp:DropDownList ID="ddlUf" runat="server" CssClass="form-control" AutoPostBack="true" DataTextField="SIGLA_UF" DataValueField="SIGLA_UF" /></td>
        </tr>
        <tr>
            <td>Município</td>
            <td><asp:DropDownList ID="ddlMunicipio" runat="server" CssClass="form-control" DataTextField="NM_CIDADE" DataValueField="COD_MUNICIPIO_IBGE" /></td>
        </tr>
        <tr>
            <td>DDD</td>
            <td><asp:TextBox ID="txDDD" runat="server" CssClass="form-control" MaxLength="3" /></td>
        </tr>
        <tr>
            <td></td>
            <td><asp:Button ID="btSalvar" runat="server" Text="Salvar" CssClass="btn" /></td>
        </tr>
    </table>
    <p><asp:Label ID="lbResultado" runat="server" /></p>
    <p><asp:HyperLink ID="lnkLogin" runat="server" NavigateUrl="~/Login.aspx">Ir para a tela de acesso</asp:HyperLink></p>
</asp:Content>
