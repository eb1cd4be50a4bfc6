<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/adm.Master" Inherits="alrotix.pesquisa_ocorrencia" Title="alrotix - Pesquisa de ocorrências" %>
<%-- Occurrence search (all handlers use Handles). The rows built in code call the site script
     lightbox(spec, url), loaded here through ScriptManager1. --%>
<asp:Content ID="cHead" ContentPlaceHolderID="head" runat="server">
</asp:Content>
<asp:Content ID="cScript" ContentPlaceHolderID="ScriptManagerHolder" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server">
        <Scripts>
            <asp:ScriptReference Path="js/lightbox.js" />
        </Scripts>
    </asp:ScriptManager>
</asp:Content>
<asp:Content ID="cMain" ContentPlaceHolderID="ContentPlaceHolder2" runat="server">
    <div class="caixa">
        <h2>Pesquisa de ocorrências</h2>
        <div class="campo">
            <span class="rotulo">Data inicial</span>
            <asp:TextBox ID="txt_Ini_Dia" runat="server" CssClass="num2" MaxLength="2" ToolTip="dia" /> /
            <asp:TextBox ID="txt_Ini_Mes" runat="server" CssClass="num2" MaxLength="2" ToolTip="mês" /> /
            <asp:TextBox ID="txt_Ini_Ano" runat="server" CssClass="num4" MaxLength="4" ToolTip="ano" />
            &nbsp; <span class="rotulo">Data final</span>
            <asp:TextBox ID="txt_Fim_Dia" runat="server" CssClass="num2" MaxLength="2" ToolTip="dia" /> /
            <asp:TextBox ID="txt_Fim_Mes" runat="server" CssClass="num2" MaxLength="2" ToolTip="mês" /> /
            <asp:TextBox ID="txt_Fim_Ano" runat="server" CssClass="num4" MaxLength="4" ToolTip="ano" />
        </div>
        <div class="campo">
            <span class="rotulo">Operador</span>
            <asp:DropDownList ID="ddl_ListaOperador" runat="server" />
        </div>
        <div class="campo">
            <span class="rotulo">Telefone (DDD, número)</span>
            <asp:TextBox ID="txt_telefoneDDD" runat="server" CssClass="num2" MaxLength="3" />
            <asp:TextBox ID="txt_telefoneNM" runat="server" MaxLength="12" />
        </div>
        <div class="campo">
            <span class="rotulo">Nº da ocorrência (4 dígitos)</span>
            <asp:TextBox ID="txt_NM_Oco" runat="server" CssClass="num4" MaxLength="4" />
        </div>
        <div class="campo">
            <asp:LinkButton ID="lnk_pesquisa" runat="server" Text="Pesquisar" CssClass="botao" />
        </div>
    </div>
    <asp:UpdatePanel ID="udpt" runat="server">
        <ContentTemplate>
            <div class="caixa">
                <asp:Label ID="lbl_InfoRegistro" runat="server" />
                <table class="grid">
                    <tr><th>Nº</th><th>Data/Hora</th><th>Apelido</th><th>Telefone</th><th>Ficha</th><th>Gravação</th><th>-</th></tr>
                    <asp:Literal ID="grid" runat="server" />
                </table>
                <div class="paginacao">
                    <asp:LinkButton ID="lnk_antes" runat="server" Text="&laquo; Anterior" />
                    <span>Página <asp:Label ID="lbl_intNumeroPaginaAtual" runat="server" /> de
                        <asp:Label ID="lbl_intNumeroPaginaTotal" runat="server" /></span>
                    <asp:LinkButton ID="lnk_depois" runat="server" Text="Próxima &raquo;" />
                </div>
            </div>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
