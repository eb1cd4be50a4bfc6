<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/adm.Master" Inherits="System.Web.UI.Page" Title="alrotix - Administração" %>
<%-- Admin home (Login1 sends AcessoTP=1 users here). No code-behind: the master guards the page. --%>
<asp:Content ID="cHead" ContentPlaceHolderID="head" runat="server">
</asp:Content>
<asp:Content ID="cScript" ContentPlaceHolderID="ScriptManagerHolder" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
</asp:Content>
<asp:Content ID="cMain" ContentPlaceHolderID="ContentPlaceHolder2" runat="server">
    <div class="caixa">
        <h2>Ocorrências e operadores</h2>
        <ul>
            <li><a href="../pesquisa-ocorrencia.aspx">Pesquisa de ocorrências</a></li>
            <li><a href="../operador_senha.aspx">Redefinir a senha de um operador</a></li>
        </ul>
    </div>
    <div class="caixa">
        <h2>Relatórios</h2>
        <ul>
            <li><a href="../R1ChamadasRecebidas.aspx">R1 Chamadas recebidas</a></li>
            <li><a href="../r2ChamadasTipo.aspx">R2 Chamadas por tipo</a></li>
            <li><a href="../R3EnvioVeiculos.aspx?RelTP=R3">R3 Envio de veículos</a></li>
            <li><a href="../R3EnvioVeiculos.aspx?RelTP=R4">R4 Atendimento pré-hospitalar</a></li>
            <li><a href="../R3EnvioVeiculos.aspx?RelTP=R5">R5 Atendimento inter-hospitalar</a></li>
            <li><a href="../R6TempoResposta.aspx">R6 Tempo de resposta</a></li>
            <li><a href="../R7TempoRespostaDetalhado.aspx">R7 Tempo de resposta detalhado</a></li>
            <li><a href="../R8TempoRespostaOcorrencia.aspx">R8 Tempo de resposta por ocorrência</a></li>
            <li><a href="../R9HistoricoIngresso.aspx">R9 Histórico de ingresso</a></li>
            <li><a href="../R10Motivo.aspx">R10 Motivo e sexo</a></li>
        </ul>
    </div>
    <div class="caixa">
        <h2>Painel</h2>
        <ul>
            <li><a href="../painel_Tempo.aspx">Painel de tempos</a></li>
        </ul>
    </div>
</asp:Content>
