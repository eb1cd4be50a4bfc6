<%@ Page Title="R9 - Histórico de Ingresso" Language="C#" MasterPageFile="~/Relatorios.Master" AutoEventWireup="true" Inherits="alrotix.R9HistoricoIngresso" %>
<asp:Content ID="ContentHead" ContentPlaceHolderID="HeadRel" runat="server">
</asp:Content>
<asp:Content ID="ContentFiltros" ContentPlaceHolderID="ConteudoRel" runat="server">
    <h4>Relatório de Histórico de Ingresso dos Operadores</h4>
    <div class="filtros">
        <table>
            <tr>
                <td>
                    Data<br />
                    <asp:TextBox ID="tx_dtInicial" runat="server" CssClass="form-control input-sm" placeholder="dd/mm/aaaa" MaxLength="10" AutoPostBack="true" OnTextChanged="tx_Data_TextChanged" />
                </td>
                <td>
                    Perfil<br />
                    <asp:DropDownList ID="dd_perfil" runat="server" CssClass="form-control input-sm" DataTextField="ProfissionalDS" DataValueField="ProfissionalTP" />
                </td>
            </tr>
        </table>
        <asp:Button ID="bt_pesquisar" runat="server" Text="Pesquisar" OnClick="bt_pesquisar_Click" />
        <asp:Label ID="lb_aviso" runat="server" CssClass="alert-danger" Visible="false" />
        <asp:UpdateProgress ID="UpdateProgressEnvio" runat="server">
            <ProgressTemplate><span class="progresso">Carregando...</span></ProgressTemplate>
        </asp:UpdateProgress>
    </div>
</asp:Content>
<asp:Content ID="ContentRelatorio" ContentPlaceHolderID="PlaceRelatorio" runat="server">
    <asp:Literal ID="lit_titulo_relatorio" runat="server" />
    <asp:Label ID="lb_periodo" runat="server" />
    <asp:Button ID="btnExportExcel" runat="server" Text="Exportar para Excel" OnClick="btnExportExcel_Click" />
    <asp:GridView ID="GridRel" runat="server" CssClass="grid" AutoGenerateColumns="true" AllowPaging="true" PageSize="20"
        EmptyDataText="Nenhum registro encontrado."
        OnPageIndexChanging="GridRel_PageIndexChanging" OnRowDataBound="GridRel_DataBound">
    </asp:GridView>
    <asp:GridView ID="GridExcel" runat="server" AutoGenerateColumns="true" Visible="false">
    </asp:GridView>
</asp:Content>
