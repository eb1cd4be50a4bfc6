<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/adm.Master" Inherits="alrotix.Operador_senha" Title="alrotix - Redefinir senha de operador" %>
<%-- Resets the chosen operator's password to the default word (bt_reset_Click, Handles). The two
     lists come from the data sources below; OperadorTp posts back and lst_operadores reads it. --%>
<asp:Content ID="cHead" ContentPlaceHolderID="head" runat="server">
</asp:Content>
<asp:Content ID="cScript" ContentPlaceHolderID="ScriptManagerHolder" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
</asp:Content>
<asp:Content ID="cMain" ContentPlaceHolderID="ContentPlaceHolder2" runat="server">
    <div class="caixa">
        <h2>Redefinir a senha de um operador</h2>
        <div class="campo">Administrador: <asp:Label ID="lb_userId" runat="server" /></div>
        <asp:UpdatePanel ID="udpt" runat="server">
            <ContentTemplate>
                <asp:Label ID="lbl_InfoRegistro" runat="server" />
                <div class="campo">
                    <asp:Label ID="sel1" runat="server" CssClass="rotulo" AssociatedControlID="OperadorTp" Text="Tipo de profissional" />
                    <asp:DropDownList ID="OperadorTp" runat="server" AutoPostBack="true"
                        DataSourceID="lst_OperadorTp" DataTextField="ProfissionalDS" DataValueField="ProfissionalTP"
                        AppendDataBoundItems="true">
                        <asp:ListItem Text="-- selecione --" Value="" />
                    </asp:DropDownList>
                    <asp:SqlDataSource ID="lst_OperadorTp" runat="server"
                        ConnectionString="<%$ ConnectionStrings:SQLConnectionString %>"
                        ProviderName="System.Data.SqlClient"
                        SelectCommand="SELECT ProfissionalTP, ProfissionalDS FROM ProfissionalTP WHERE RegAtivo = '1' AND (ProfissionalExibe = 'O' OR ProfissionalExibe = 'D') ORDER BY ProfissionalDS" />
                </div>
                <div class="campo">
                    <asp:Label ID="sel2" runat="server" CssClass="rotulo" AssociatedControlID="operador" Text="Operador" />
                    <asp:DropDownList ID="operador" runat="server"
                        DataSourceID="lst_operadores" DataTextField="OperadorApelido" DataValueField="OperadorID" />
                    <asp:SqlDataSource ID="lst_operadores" runat="server"
                        ConnectionString="<%$ ConnectionStrings:SQLConnectionString %>"
                        ProviderName="System.Data.SqlClient"
                        SelectCommand="SELECT OperadorID, OperadorApelido FROM OperadoresDados WHERE ProfisionalTP = @ProfisionalTP AND RegAtivo = '1' AND NOT (OperadorID BETWEEN 90 AND 100) ORDER BY OperadorApelido">
                        <SelectParameters>
                            <asp:ControlParameter Name="ProfisionalTP" ControlID="OperadorTp" PropertyName="SelectedValue" Type="String" />
                        </SelectParameters>
                    </asp:SqlDataSource>
                </div>
                <asp:Label ID="lb_aviso" runat="server" Visible="false" />
                <div class="campo">
                    <asp:Button ID="bt_reset" runat="server" Text="Redefinir senha" CssClass="botao"
                        OnClientClick="return confirm('Redefinir a senha do operador escolhido para a senha padrão?');" />
                </div>
                <a href="operador_senha.aspx">Redefinir outra senha</a>
            </ContentTemplate>
        </asp:UpdatePanel>
    </div>
</asp:Content>
