<%@ Page Language="C#" AutoEventWireup="false" Inherits="alrotix.CorrigeFila" %>
<%-- CorrigeFila.aspx?ocoId=N shows occurrence N and offers the repair of a stuck doctor queue
     and/or radio queue (each button shown by Page_Load only when that repair applies). --%>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Corrigir fila</title>
    <link href="css/site.css" rel="stylesheet" type="text/css" />
    <style type="text/css">
        .col-sm-12 { display: block; width: auto; }
        .text-center { text-align: center; }
        .label-success, .label-warning { color: #fff; padding: 10px; margin: 10px 0; font-weight: bold; }
        .label-success { background: #5cb85c; }
        .label-warning { background: #f0ad4e; }
        .label-success input, .label-warning input { margin-top: 8px; }
    </style>
</head>
<body>
    <form id="form1" runat="server">
    <div class="topo"><div class="titulo">Corrigir fila da ocorrência</div></div>
    <div class="conteudo">
        <div id="div_conteudo" runat="server" class="caixa">
            <h2>Ocorrência nº <asp:Label ID="lb_nu_ocorrencia" runat="server" /></h2>
            <div class="campo"><span class="rotulo">Data/hora</span> <asp:Label ID="lb_data" runat="server" /></div>
            <div class="campo"><span class="rotulo">Apelido</span> <asp:Label ID="lb_apelido" runat="server" /></div>
            <div class="campo"><span class="rotulo">Telefone</span> <asp:Label ID="lb_telefone" runat="server" /></div>
            <div class="campo">
                <asp:Button ID="bt_fixFila_med" runat="server" Text="Corrigir fila médica/TARM" CssClass="botao"
                    OnClientClick="return confirm('Devolver a ocorrência à fila?');" />
                <asp:Button ID="bt_fixFila_rad" runat="server" Text="Corrigir fila do rádio-operador" CssClass="botao"
                    OnClientClick="return confirm('Devolver a solicitação de veículo à fila do rádio?');" />
            </div>
        </div>
        <div id="div_aviso" runat="server" visible="false" class="col-sm-12 text-center">
            <asp:Label ID="lb_aviso" runat="server" />
            <div><asp:Button ID="bt_voltar" runat="server" Text="Voltar" CssClass="botao" /></div>
        </div>
    </div>
    </form>
</body>
</html>
