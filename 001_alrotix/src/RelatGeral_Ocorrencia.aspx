<%@ Page Language="C#" AutoEventWireup="false" Inherits="alrotix.RelatGeral_Ocorrencia" %>
<%-- RelatGeral_Ocorrencia.aspx?OcorrenciaID=N: full printable report of occurrence N. The
     code-behind declares its controls itself (no designer file); every one is declared here with
     the same ID. Page_Load fills them through the OLE DB stand-in (stubs/OleDb). --%>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Relatório geral da ocorrência</title>
    <style type="text/css">
        body { font-family: Arial, Helvetica, sans-serif; font-size: 12px; margin: 10px; color: #000; background: #fff; }
        .relat { width: 100%; max-width: 1000px; border-collapse: collapse; }
        .relat td { padding: 2px 4px; vertical-align: top; }
        .secao { background: #d9e2ec; font-weight: bold; font-size: 13px; padding: 3px 4px; margin-top: 8px; max-width: 992px; }
        .cab { font-size: 14px; font-weight: bold; }
        .rot { font-weight: bold; white-space: nowrap; }
        .tabela { width: 100%; max-width: 1000px; }
        @media print { .nao-imprimir { display: none; } }
    </style>
</head>
<body>
    <form id="Form1" runat="server">
        <div class="nao-imprimir"><a href="javascript:window.print();">Imprimir</a></div>

        <table class="relat">
            <tr>
                <td class="cab"><asp:Label ID="Label10" runat="server" Text="RELATÓRIO GERAL DA OCORRÊNCIA" /></td>
                <td class="cab"><asp:Label ID="Label1" runat="server" /></td>
                <td><asp:Label ID="Label2" runat="server" /></td>
            </tr>
            <tr>
                <td><asp:Label ID="Label3" runat="server" /></td>
                <td><asp:Label ID="Label6" runat="server" /></td>
                <td><asp:Label ID="Label5" runat="server" Text="Vítimas: " /><asp:Label ID="Label4" runat="server" /></td>
            </tr>
        </table>

        <div class="secao">SOLICITANTE</div>
        <table class="relat">
            <tr>
                <td class="rot">Nome:</td><td><asp:Label ID="lblSolicitanteNM" runat="server" /></td>
                <td class="rot">Telefone:</td><td>(<asp:Label ID="lblTelDDD" runat="server" />) <asp:Label ID="lblTel" runat="server" /></td>
            </tr>
            <tr>
                <td class="rot">Relação com a vítima:</td><td><asp:Label ID="lblRelSolicVitima" runat="server" /></td>
                <td class="rot">Estado emocional:</td><td><asp:Label ID="lblEstEmocional" runat="server" /></td>
            </tr>
            <tr>
                <td class="rot">Programa de saúde:</td><td><asp:Label ID="lblProgramaSaude" runat="server" /></td>
                <td class="rot">Cadastrado por:</td><td><asp:Label ID="lblCadastr" runat="server" /></td>
            </tr>
            <tr>
                <td class="rot">Tipo de ligação:</td><td><asp:Label ID="lblTpLigacao" runat="server" /></td>
                <td class="rot">Origem:</td><td><asp:Label ID="lblOrigem" runat="server" /></td>
            </tr>
        </table>
        <asp:Table ID="tblEndSol" runat="server" CssClass="tabela" />

        <div class="secao">OCORRÊNCIA</div>
        <table class="relat">
            <tr>
                <td class="rot">Tipo:</td><td><asp:Label ID="lblTpOcorrencia" runat="server" /></td>
                <td class="rot">Motivo:</td><td><asp:Label ID="lblMotOcorrencia" runat="server" /></td>
            </tr>
            <tr>
                <td class="rot">Início:</td><td><asp:Label ID="lblDtHr" runat="server" /></td>
                <td class="rot">Encerramento:</td><td><asp:Label ID="lblOcorrenciaFinalDT" runat="server" /></td>
            </tr>
            <tr>
                <td colspan="4"><asp:Label ID="lblQueixa1" runat="server" CssClass="rot" /> <asp:Label ID="lblQueixa" runat="server" /></td>
            </tr>
            <tr>
                <td colspan="4"><asp:Label ID="lblApelido1" runat="server" CssClass="rot" /> <asp:Label ID="lblApelido" runat="server" /></td>
            </tr>
        </table>

        <div class="secao"><asp:Label ID="lblTitulo3" runat="server" Text="ENDEREÇO DA OCORRÊNCIA" /></div>
        <table class="relat">
            <tr>
                <td colspan="2"><asp:Label ID="lblTpLogrO" runat="server" /> <asp:Label ID="lblLogrO" runat="server" /> <asp:Label ID="lblNumeroO" runat="server" /></td>
            </tr>
            <tr>
                <td colspan="2"><asp:Label ID="lblBairroO" runat="server" /><asp:Label ID="lblMunicipioO" runat="server" /><asp:Label ID="lblEstadoO" runat="server" /></td>
            </tr>
            <tr>
                <td class="rot">CEP:</td><td><asp:Label ID="lblCEPO" runat="server" /></td>
            </tr>
            <tr>
                <td class="rot">Ponto de referência:</td><td><asp:Label ID="lblRefO" runat="server" /></td>
            </tr>
        </table>

        <asp:Table ID="tblApoio" runat="server" CssClass="tabela" />
        <asp:Table ID="TB_CENA" runat="server" CssClass="tabela" />
        <asp:Table ID="TB1" runat="server" CssClass="tabela" />
        <asp:Table ID="tabela" runat="server" CssClass="tabela" />
        <asp:Table ID="tabela2" runat="server" CssClass="tabela" />
    </form>
</body>
</html>
