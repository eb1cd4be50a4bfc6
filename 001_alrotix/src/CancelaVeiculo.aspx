<%@ Page Language="C#" AutoEventWireup="false" Inherits="alrotix.CancelaVeiculo" %>
<%-- CancelaVeiculo.aspx?ocoId=N lists the vehicles still bound to the open occurrence N; each row
     links to ?ocoId=N&cancelVeicId=V&vseq=S, which releases that vehicle (Page_Load). --%>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Liberar veículo</title>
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
    <div class="topo"><div class="titulo">Liberar veículo da ocorrência</div></div>
    <div class="conteudo">
        <div id="div_conteudo" runat="server" class="caixa">
            <h2>Ocorrência nº <asp:Label ID="lb_nu_ocorrencia" runat="server" /></h2>
            <div class="campo"><span class="rotulo">Data/hora</span> <asp:Label ID="lb_data" runat="server" /></div>
            <div class="campo"><span class="rotulo">Apelido</span> <asp:Label ID="lb_apelido" runat="server" /></div>
            <div class="campo"><span class="rotulo">Telefone</span> <asp:Label ID="lb_telefone" runat="server" /></div>
            <asp:GridView ID="GridVeiculos" runat="server" AutoGenerateColumns="false" CssClass="grid"
                EmptyDataText="Nenhum veículo a liberar.">
                <Columns>
                    <asp:BoundField DataField="VeiculoID" HeaderText="Veículo" />
                    <asp:BoundField DataField="VeiculoDS" HeaderText="Descrição" />
                    <asp:BoundField DataField="VeiculoSEQ" HeaderText="Envio (seq.)" />
                    <asp:HyperLinkField Text="Liberar" HeaderText="Liberar"
                        DataNavigateUrlFields="OcorrenciaID,VeiculoID,VeiculoSEQ"
                        DataNavigateUrlFormatString="CancelaVeiculo.aspx?ocoId={0}&cancelVeicId={1}&vseq={2}" />
                </Columns>
            </asp:GridView>
        </div>
        <div id="div_aviso" runat="server" visible="false" class="col-sm-12 text-center">
            <asp:Label ID="lb_aviso" runat="server" />
            <div><asp:Button ID="bt_voltar" runat="server" Text="Voltar" CssClass="botao" /></div>
        </div>
    </div>
    </form>
</body>
</html>
