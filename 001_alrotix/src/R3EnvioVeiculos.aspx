<%@ Page Title="R3/R4/R5 - Envio de Veículos" Language="C#" MasterPageFile="~/Relatorios.Master" AutoEventWireup="true" Inherits="alrotix.R3EnvioVeiculos" %>
<asp:Content ID="ContentHead" ContentPlaceHolderID="HeadRel" runat="server">
</asp:Content>
<asp:Content ID="ContentFiltros" ContentPlaceHolderID="ConteudoRel" runat="server">
    <asp:Literal ID="lit_titulo_relatorio" runat="server" />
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
                <td>
                    Tipo de unidade móvel<br />
                    <asp:DropDownList ID="dd_unidadeMovel" runat="server" CssClass="form-control input-sm" DataTextField="VeiculoDS" DataValueField="VeiculoTP"
                        AutoPostBack="true" OnSelectedIndexChanged="dd_unidadeMovel_SelectedIndexChanged" />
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
            <tr>
                <td>
                    Unidades móveis<br />
                    <asp:ListBox ID="box_unidadeMovel" runat="server" SelectionMode="Multiple" Rows="8" DataTextField="VeiculoDS" DataValueField="VeiculoID" />
                </td>
                <td>
                    <br />
                    <asp:Button ID="bt_todas_unidade" runat="server" Text="Todas &gt;&gt;" OnClick="bt_todas_unidade_Click" />
                    <asp:Button ID="bt_insere_unidade" runat="server" Text="&gt;" OnClick="bt_insere_unidade_Click" />
                    <asp:Button ID="bt_remove_unidade" runat="server" Text="&lt;" OnClick="bt_remove_unidade_Click" />
                    <asp:Button ID="bt_nenhuma_unidade" runat="server" Text="&lt;&lt; Nenhuma" OnClick="bt_nenhuma_unidade_Click" />
                </td>
                <td>
                    Unidades selecionadas<br />
                    <asp:ListBox ID="box_unidadeMovel_selecionada" runat="server" SelectionMode="Multiple" Rows="8" DataTextField="VeiculoDS" DataValueField="VeiculoID" />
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
    <asp:Label ID="lb_periodo" runat="server" />
    <asp:Button ID="btnExportExcel" runat="server" Text="Exportar para Excel" OnClick="btnExportExcel_Click" />
    <asp:GridView ID="GridRel" runat="server" CssClass="grid" AutoGenerateColumns="true" AllowPaging="true" PageSize="40"
        EmptyDataText="Nenhum registro encontrado."
        OnPageIndexChanging="GridRel_PageIndexChanging" OnDataBound="GridRel_DataBound">
    </asp:GridView>
    <asp:GridView ID="GridExcel" runat="server" AutoGenerateColumns="true" Visible="false" OnDataBound="GridRel_DataBound">
    </asp:GridView>
</asp:Content>
