<%@ Page Language="C#" AutoEventWireup="false" Inherits="alrotix.ficha_ocorrenciaM" %>
<%-- ficha_ocorrenciaM.aspx?OcoCodId=N: compact printable record of occurrence N, built in
     Page_Load from labels and literals (no server form or head: the designer has none). --%>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Ficha da ocorrência</title>
    <link href="css/site.css" rel="stylesheet" type="text/css" />
    <style type="text/css">
        .ficha td { padding: 3px 8px; vertical-align: top; }
        .ficha .rotulo { font-weight: bold; white-space: nowrap; }
        .secao { margin-top: 10px; }
    </style>
</head>
<body>
    <div class="conteudo">
        <div class="nao-imprimir"><a href="javascript:window.print();">Imprimir</a></div>

        <div class="rows topo-ficha box-interno">
            <h2>FICHA DE REGULAÇÃO</h2>
            <table class="ficha">
                <tr>
                    <td class="rotulo">Emissão:</td>
                    <td><asp:Label ID="lbl_dataEmissao" runat="server" /> <asp:Label ID="lbl_horaEmissao" runat="server" /></td>
                    <td class="rotulo">Operador:</td>
                    <td><asp:Label ID="lbl_operador" runat="server" /></td>
                </tr>
            </table>
        </div>

        <div class="rows controle-acesso-box-full secao">
            <h2>DADOS DA OCORRÊNCIA</h2>
            <table class="ficha largura-total border-print">
                <tr>
                    <td class="rotulo">Nº Ocorrência:</td><td><asp:Label ID="lbl_numOcorrencia" runat="server" /></td>
                    <td class="rotulo">Qtd. vítimas:</td><td><asp:Label ID="lbl_qtVitima" runat="server" /></td>
                </tr>
                <tr>
                    <td class="rotulo">Início:</td><td><asp:Label ID="lbl_DtHrInicio" runat="server" /></td>
                    <td class="rotulo">Término:</td><td><asp:Label ID="lbl_DtHrTermino" runat="server" /></td>
                </tr>
                <tr>
                    <td class="rotulo">Classificação de risco:</td><td><asp:Label ID="lbl_ClassRisco" runat="server" /></td>
                    <td class="rotulo">Tipo / Motivo:</td><td><asp:Label ID="lbl_tipoOco" runat="server" /> / <asp:Label ID="lbl_motivoOco" runat="server" /></td>
                </tr>
                <tr>
                    <td class="rotulo">Solicitante:</td><td><asp:Label ID="lbl_nomeSolicitante" runat="server" /></td>
                    <td class="rotulo">Telefone:</td><td><asp:Label ID="lbl_telSolicitante" runat="server" /></td>
                </tr>
                <tr>
                    <td class="rotulo">Endereço:</td><td><asp:Label ID="lbl_lograOco" runat="server" /></td>
                    <td class="rotulo">Bairro:</td><td><asp:Label ID="lbl_bairroOco" runat="server" /></td>
                </tr>
                <tr>
                    <td class="rotulo">Cidade:</td><td><asp:Label ID="lbl_cidadeOco" runat="server" /></td>
                    <td class="rotulo">CEP:</td><td><asp:Label ID="lbl_cepOco" runat="server" /></td>
                </tr>
                <tr>
                    <td class="rotulo">Referência:</td><td colspan="3"><asp:Label ID="lbl_refOco" runat="server" /></td>
                </tr>
            </table>
        </div>

        <div class="rows controle-acesso-box-full secao">
            <h2>INFORMAÇÕES COMPLEMENTARES</h2>
            <table class="ficha largura-total border-print">
                <tr>
                    <td class="rotulo">Tipo de ligação:</td><td><asp:Label ID="lbl_tipoLigacao" runat="server" /></td>
                    <td class="rotulo">Origem da ligação:</td><td><asp:Label ID="lbl_origemLigacao" runat="server" /></td>
                </tr>
                <tr>
                    <td class="rotulo">Queixa:</td><td colspan="3"><asp:Label ID="lbl_queixa" runat="server" /></td>
                </tr>
            </table>
        </div>

        <div class="rows secao"><h2>VÍTIMAS</h2><asp:Literal ID="lit_tbVitima" runat="server" /></div>
        <div class="rows secao"><h2>AVALIAÇÃO NÃO ESTRUTURADA</h2><asp:Literal ID="lit_AvNaoEstr" runat="server" /></div>
        <div class="rows secao"><h2>AVALIAÇÃO ESTRUTURADA</h2><asp:Literal ID="lit_AvEstruturada" runat="server" /></div>
        <div class="rows secao"><h2>DECISÃO TÉCNICA</h2><asp:Literal ID="lit_decTecnica" runat="server" /></div>
        <div class="rows secao"><h2>CONCLUSÃO / CONDUTA</h2><asp:Literal ID="lit_conclusao" runat="server" /></div>
        <div class="rows secao"><h2>MOVIMENTAÇÃO DE VEÍCULO</h2><asp:Literal ID="lit_movVeiculo" runat="server" /></div>
        <div class="rows secao"><h2>MOVIMENTAÇÃO INTERNA DA OCORRÊNCIA</h2><asp:Literal ID="lit_movOcorrencia" runat="server" /></div>
    </div>
</body>
</html>
