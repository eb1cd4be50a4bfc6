<%@ Page Language="C#" AutoEventWireup="false" Inherits="alrotix.ficha_ocorrencia" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server" id="Head1">
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>alrotix - Ficha de regulação</title>
    <link href="css/site.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <div class="conteudo">
        <div class="nao-imprimir"><a href="javascript:window.print();">Imprimir</a></div>
        <asp:Literal ID="ltl_Ficha" runat="server" />
    </div>
    </form>
</body>
</html>
