<%@ Page Title="R1 - Chamadas Recebidas" Language="C#" MasterPageFile="~/Relatorios.Master" AutoEventWireup="true" Inherits="alrotix.R1ChamadasRecebidas" %>
<asp:Content ID="ContentHead" ContentPlaceHolderID="HeadRel" runat="server">
</asp:Content>
<asp:Content ID="ContentFiltros" ContentPlaceHolderID="ConteudoRel" runat="server">
    <h4>Relatório de Chamadas Recebidas pela Central de Regulação das Urgências</h4>
    <div class="filtros">
        <table>
            <tr>
                <td>
                    Data inicial<br />
                    <asp:TextBox ID="tx_dtInicial" runat="server" CssClass="form-control input-sm" placeholder="dd/mm/aaaa" MaxLength="10" AutoPostBack="true" OnTextChanged="tx_Data_TextChanged" />
                </td>
                <td>
                    Data final<br />
                    <asp:TextBox ID="tx_dtFinal" runat="server" CssClass="form-control input-sm" placeholder="dd/mm/aaaa" MaxLength="10" AutoPostBack="true" OnTextChanged="tx_Data_TextChanged" />
                </td>
            </tr>
        </table>
        <table class="picker">
            <tr>
                <td>
                    Municípios<br />
                    <asp:ListBox ID="box_municipio" runat="server" SelectionMode="Multiple" Rows="8" DataTextField="Municipio" DataValueField="Cod_Municipio" />
                </td>
                <td>
                    <br />
                    <asp:Button ID="bt_todos_municipio" runat="server" Text="Todos &gt;&gt;" OnClick="bt_todos_municipio_Click" />
                    <asp:Button ID="bt_insere_municipio" runat="server" Text="&gt;" OnClick="bt_insere_municipio_Click" />
                    <asp:Button ID="bt_remove_municipio" runat="server" Text="&lt;" OnClick="bt_remove_municipio_Click" />
                    <asp:Button ID="bt_nenhum_municipio" runat="server" Text="&lt;&lt; Nenhum" OnClick="bt_nenhum_municipio_Click" />
                </td>
                <td>
                    Municípios selecionados<br />
                    <asp:ListBox ID="box_municipio_selecionado" runat="server" SelectionMode="Multiple" Rows="8" DataTextField="Municipio" DataValueField="Cod_Municipio" />
                </td>
            </tr>
        </table>
        <asp:Button ID="bt_pesquisar" runat="server" Text="Pesquisar" OnClick="bt_pesquisar_Click" />
        <asp:Label ID="lb_aviso" runat="server" CssClass="alert-danger" Visible="false" />
    </div>
</asp:Content>
<asp:Content ID="ContentRelatorio" ContentPlaceHolderID="PlaceRelatorio" runat="server">
    <asp:Label ID="lb_periodo" runat="server" />
    <asp:Button ID="btnExportExcel" runat="server" Text="Exportar para Excel" OnClick="btnExportExcel_Click" />
    <asp:GridView ID="GridRel" runat="server" CssClass="grid" AutoGenerateColumns="true" AllowPaging="true" PageSize="40"
        EmptyDataText="Nenhum registro encontrado."
        OnPageIndexChanging="GridRel_PageIndexChanging" OnRowDataBound="GridRel_RowDataBound">
    </asp:GridView>
    <asp:GridView ID="GridExcel" runat="server" AutoGenerateColumns="true" Visible="false" OnRowDataBound="GridRel_RowDataBound">
    </asp:GridView>
</asp:Content>
