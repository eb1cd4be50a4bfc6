<%@ Page Title="R8 - Tempo de Resposta por Ocorrência" Language="C#" MasterPageFile="~/Relatorios.Master" AutoEventWireup="true" Inherits="alrotix.R8TempoRespostaOcorrencia" %>
<asp:Content ID="ContentHead" ContentPlaceHolderID="HeadRel" runat="server">
</asp:Content>
<asp:Content ID="ContentFiltros" ContentPlaceHolderID="ConteudoRel" runat="server">
    <h4>Relatório de Tempo de Resposta por Ocorrência</h4>
    <div class="filtros">
        <table>
            <tr>
                <td>
                    Ocorrência (final do número)<br />
                    <asp:TextBox ID="tx_ocorencia" runat="server" CssClass="form-control input-sm" MaxLength="12" />
                </td>
                <td>
                    Data inicial<br />
                    <asp:TextBox ID="tx_dtInicial" runat="server" CssClass="form-control input-sm" placeholder="dd/mm/aaaa" MaxLength="10" AutoPostBack="true" OnTextChanged="tx_Data_TextChanged" />
                </td>
                <td>
                    Data final<br />
                    <asp:TextBox ID="tx_dtFinal" runat="server" CssClass="form-control input-sm" placeholder="dd/mm/aaaa" MaxLength="10" AutoPostBack="true" OnTextChanged="tx_Data_TextChanged" />
                </td>
                <td>
                    Município<br />
                    <asp:DropDownList ID="dd_municipio" runat="server" CssClass="form-control input-sm" DataTextField="Municipio" DataValueField="Cod_Municipio" />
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
    <asp:GridView ID="GridRel" runat="server" CssClass="grid" AutoGenerateColumns="true" AllowPaging="true" PageSize="40"
        EmptyDataText="Nenhum registro encontrado."
        OnPageIndexChanging="GridRel_PageIndexChanging">
    </asp:GridView>
    <asp:GridView ID="GridExcel" runat="server" AutoGenerateColumns="true" Visible="false">
    </asp:GridView>
</asp:Content>
