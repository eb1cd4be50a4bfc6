<%@ Page Title="R7 - Tempo de Resposta Detalhado" Language="C#" MasterPageFile="~/Relatorios.Master" AutoEventWireup="true" Inherits="alrotix.R7TempoRespostaDetalhado" %>
<asp:Content ID="ContentHead" ContentPlaceHolderID="HeadRel" runat="server">
</asp:Content>
<asp:Content ID="ContentFiltros" ContentPlaceHolderID="ConteudoRel" runat="server">
    <h4>Relatório de Tempo de Resposta Detalhado por Etapa</h4>
    <div class="filtros">
        <table>
            <tr>
                <td>
                    Data inicial<br />
                    <asp:TextBox ID="tx_dtInicial" runat="server" CssClass="form-control input-sm" placeholder="dd/mm/aaaa" MaxLength="10" AutoPostBack="true" OnTextChanged="tx_Data_TextChanged" />
                </td>
                <td>
                    Período<br />
                    <asp:RadioButtonList ID="rd_dateType" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
                        <asp:ListItem Value="mes" Text="Mensal (6 meses)" Selected="True" />
                        <asp:ListItem Value="dia" Text="Diário (15 dias)" />
                    </asp:RadioButtonList>
                </td>
                <td>
                    Data final<br />
                    <asp:TextBox ID="tx_dtFinal" runat="server" CssClass="form-control input-sm" placeholder="dd/mm/aaaa" MaxLength="10" AutoPostBack="true" OnTextChanged="tx_Data_TextChanged" ToolTip="Usada para carregar os municípios; o relatório calcula a data final pelo período escolhido" />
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
        OnPageIndexChanging="GridRel_PageIndexChanging" OnPreRender="GridRel_PreRender">
    </asp:GridView>
    <asp:GridView ID="GridExcel" runat="server" AutoGenerateColumns="true" Visible="false">
    </asp:GridView>
</asp:Content>
