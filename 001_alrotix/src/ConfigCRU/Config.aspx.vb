Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Database update page (Config.aspx?conf=bd). It shows which database SQLConnectionString names
''' and, on request, runs Estrutura's update routines on it, one after the other, reporting each
''' outcome. Only a session signed in through autenticaADM may use it.
''' </summary>
''' <remarks>
''' The class is not called Config: VB names are case-insensitive, so alrotix.Config would be the
''' same type as alrotix.config, the settings master page (config.Master.vb).
''' </remarks>
Public Class ConfigBD
    Inherits System.Web.UI.Page

    Protected WithEvents lbBanco As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbVersao As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btAtualizar As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lbResultado As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkContinuar As Global.System.Web.UI.WebControls.HyperLink

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The redirect stays outside any Try, so its ThreadAbortException is not swallowed.
        If Not AdministradorAutenticado(Me) Then
            Response.Redirect("autenticaADM.aspx")
        End If

        If Not IsPostBack Then
            MostraBanco()
        End If
    End Sub

    ''' <summary>
    ''' The same test autenticaADM makes to skip its form: the session's GUID must still equal the
    ''' application value stored under the operator's nickname. config_municipio uses it too.
    ''' </summary>
    Friend Shared Function AdministradorAutenticado(ByVal pagina As System.Web.UI.Page) As Boolean
        Try
            If pagina.Session("OperadorID2") Is Nothing OrElse pagina.Session("configADM") Is Nothing Then
                Return False
            End If
            Dim dr As DataTable = usuario_seleciona.UsuarioSelecionaID(pagina.Session("OperadorID2").ToString())
            If dr.Rows.Count = 0 Then
                Return False
            End If
            Dim apelido As String = dr.Rows(0).Item("OperadorApelido").ToString()
            Return pagina.Application(apelido) IsNot Nothing AndAlso pagina.Session("configADM").ToString() = pagina.Application(apelido).ToString()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub MostraBanco()
        Dim conString As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("SQLConnectionString")
        Try
            Dim dados As New SqlConnectionStringBuilder(conString.ConnectionString)
            lbBanco.Text = HttpUtility.HtmlEncode(dados.InitialCatalog) & " em " & HttpUtility.HtmlEncode(dados.DataSource)
        Catch ex As Exception
            lbBanco.Text = "Conexão SQLConnectionString não configurada"
        End Try

        Try
            If Estrutura.VerificaVersao() Then
                lbVersao.Text = "Atualizado (versão 1.4.5)"
            Else
                lbVersao.Text = "Desatualizado (anterior à versão 1.4.5)"
            End If
        Catch ex As Exception
            lbVersao.Text = "Não foi possível consultar o banco: " & HttpUtility.HtmlEncode(ex.Message)
        End Try
    End Sub

    Protected Sub btAtualizar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btAtualizar.Click
        Dim conString As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("SQLConnectionString")
        Dim relato As New Text.StringBuilder
        Dim sucesso As Boolean = True

        ' Every routine runs, in this order, even when an earlier one fails.
        sucesso = Executa("Estrutura (tabelas e campos)", Function() Estrutura.AtualizaEstruturaBanco(conString), relato) And sucesso
        sucesso = Executa("Variáveis da versão", Function() Estrutura.AtualizaVariaveisVersao(conString), relato) And sucesso
        sucesso = Executa("Índices", Function() Estrutura.AtualizaIndices(conString), relato) And sucesso
        sucesso = Executa("Parâmetros do sistema",
                          Function()
                              Estrutura.AtualizaParametrosSistema()
                              Return True
                          End Function, relato) And sucesso

        MostraBanco()

        If sucesso Then
            lbResultado.CssClass = "ok"
            relato.Insert(0, "Banco de dados atualizado com sucesso.<br />")
            lnkContinuar.Visible = True
        Else
            lbResultado.CssClass = "erro"
            relato.Insert(0, "A atualização do banco de dados não foi concluída.<br />")
            lnkContinuar.Visible = False
        End If
        lbResultado.Text = relato.ToString()
    End Sub

    ''' <summary>
    ''' Runs one routine and appends its outcome. Some routines report failure by returning False,
    ''' others by throwing; both count as failure.
    ''' </summary>
    Private Function Executa(ByVal nome As String, ByVal rotina As Func(Of Boolean), ByVal relato As Text.StringBuilder) As Boolean
        Dim ok As Boolean
        Dim detalhe As String = ""
        Try
            ok = rotina()
        Catch ex As Exception
            ok = False
            detalhe = " (" & HttpUtility.HtmlEncode(ex.Message) & ")"
        End Try
        relato.Append(HttpUtility.HtmlEncode(nome) & ": " & If(ok, "OK", "falhou" & detalhe) & "<br />")
        Return ok
    End Function

End Class
