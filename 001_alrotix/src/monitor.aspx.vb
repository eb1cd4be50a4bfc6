' Checks that an operator is logged in, then fills an origin dropdown and header labels, searches
' finished occurrences by origin and date range into a paged grid, passes report dates on through
' the session, and logs the operator off. Page_Load runs carregar only on the first request, after
' the session check. btPesquisa_Click and the pager both go through Pesquisar, which uses the
' class fields ds, sql, adapter and the parsed filter values. lnk_sair_Click calls logoff before
' it clears the session.
Imports COMCRIPTO.Gravador
Imports COMCRIPTO.util
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data

Partial Public Class monitor
    Inherits System.Web.UI.Page

    Private m_str As String

    Public Property str As String
        Get
            Return m_str
        End Get
        Set(value As String)
            m_str = value
        End Set
    End Property

    Dim connection As SqlConnection

    ''' <summary>
    ''' Preenche a página
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Only the first GET fills in the final-date boxes with today's date. Postbacks keep what
        ' the user typed.
        If Not IsPostBack Then
            Dim txt_DtFim As String = DataHr.FormataData(DateTime.Now.ToString())
            txt_dtFinal.Text = txt_DtFim.Replace("-", "/")
            Dim txt_DtFim_Rel As String = DataHr.FormataData(DateTime.Now.ToString())
            txt_dtFinal_rel.Text = txt_DtFim_Rel.Replace("-", "/")
            ' CStr(Nothing) gives an empty string, so a missing session key also sends the user to
            ' the login page.
            If CStr(Session("OperadorID1")) = "" Then
                Response.Redirect("~/login.aspx")
                Return
            End If
            carregar()
            HiddenFieldidUser.Value = Session("operadorID1").ToString
        End If


    End Sub

    Sub New()
        ' The DataSet is created once per page instance and filled by Pesquisar.
        ds = New DataSet()
    End Sub

    ''' <summary>
    ''' carrega as informações
    ''' </summary>
    Protected Sub carregar()
        'Cria uma instrução SQL
        Dim cmdBuscaOrigem As Common.DbCommand = Acesso_Dados.CreateCommand()
        cmdBuscaOrigem.CommandText = "SELECT OrigemOcoCOD, OrigemOcoDS FROM OrigemOco"

        'Cria uma consulta SQL que trás todas as origens existentes 
        Dim dtBuscaOrigem As DataTable = Acesso_Dados.ExecuteReader(cmdBuscaOrigem)
        orig_list.DataSource = dtBuscaOrigem
        orig_list.DataTextField = "OrigemOcoDS"
        orig_list.DataValueField = "OrigemOcoCOD"
        orig_list.DataBind()
        ' DataBind has already copied the rows into the list items, so clearing the table does not
        ' empty the dropdown.
        dtBuscaOrigem.Clear()
        'Carrega o primeiro item da lista DropDrownList
        orig_list.Items.Add(New ListItem("TODAS", "99"))
        ' The "99" item is added after the bound rows and selected by default. Pesquisar treats
        ' "99" as "no origin filter".
        orig_list.SelectedValue = "99"
        BtPosOco.Enabled = True

        'Carrega as informações que serão exibidas no topo da pagina principal
        cmdBuscaOrigem.CommandText = "SELECT Valor FROM ParametrosSistema WHERE Chave = 'VERSAO-SISTEMA'"
        ' The same command object is reused for the version lookup. Rows(0) expects the
        ' VERSAO-SISTEMA key to exist.
        dtBuscaOrigem = Acesso_Dados.ExecuteReader(cmdBuscaOrigem)
        lbl_Versao.Text = dtBuscaOrigem.Rows(0).Item("Valor").ToString()
        lbl_Regiao.Text = ConfigurationManager.AppSettings("MunicipioNM")
        ' The forwarded-for header is preferred, and REMOTE_ADDR is used when that header is
        ' absent or empty.
        Dim ipUsuario As String = Request.ServerVariables("HTTP_X_FORWARDED_FOR")
        If ipUsuario Is Nothing OrElse ipUsuario = "" Then
            ipUsuario = Request.ServerVariables("REMOTE_ADDR")
        End If
        lbl_ip.Text = ipUsuario
    End Sub

    ''' <summary>
    ''' Executa o link de saída da página
    ''' </summary>
    Protected Sub lnk_sair_Click(sender As Object, e As EventArgs)
        Dim operadorID As Object = Session("OperadorID1")
        ' The database logoff runs only when there is an operator ID, but the session is cleared
        ' and the user redirected in every case.
        If operadorID IsNot Nothing AndAlso operadorID.ToString() <> "" Then
            logoff(operadorID.ToString())
        End If
        Session.Clear()
        Response.Redirect("~/login.aspx")
    End Sub

    ''' <summary>
    ''' Abre a página de posicionamento da ocorrência
    ''' </summary>
    Protected Sub BtPosOco_Click(sender As Object, e As EventArgs)
        Dim p As String = Session("OperadorID1").ToString()
        Response.Redirect("MntPosicaoOcorrencia.aspx?OperadorID1=" + lbl_operador.Text + "&id=" + DateTime.Now.ToString)
    End Sub

    ''' <summary>
    ''' * Essa rotina chama o método responsável por preenchar o gridView de acordo com a origem selecionada
    ''' </summary>
    Protected Sub btPesquisa_Click(sender As Object, e As EventArgs)
        lbl_alerta.Text = ""
        ' Both period boxes are required. A new search resets the grid to page 0 so results start
        ' from the first page.
        If txt_dtInicio.Text = "" OrElse txt_dtFinal.Text = "" Then
            lbl_alerta.Text = lbl_alerta.Text + " selecione o período inicial e final! "
        Else
            Listar_GridView.PageIndex = 0
            Pesquisar()
        End If
    End Sub
    ''' <summary>
    ''' retorna as ocorrências ocorridas no período 
    ''' a partir da origem selecionada
    ''' </summary>
    Public Sub Pesquisar()
        ' When "TODAS" is selected this parses "99", but that value is never bound as a parameter.
        origemOcorrenciaId = Convert.ToInt64(orig_list.SelectedValue)

        Dim dataInicioFormatada As String = txt_dtInicio.Text
        ' Slashes become dashes before culture-dependent parsing. The start gets 0:0:0 and the end
        ' gets 23:59:59, so the whole final day is included.
        dataInicio = Convert.ToDateTime(dataInicioFormatada.Replace("/", "-") + " 0:0:0")

        Dim dataFinalFormatada As String = txt_dtFinal.Text
        dataFinal = Convert.ToDateTime(dataFinalFormatada.Replace("/", "-") + " 23:59:59")

        connection = New SqlConnection()
        connection.ConnectionString = ConfigurationManager.ConnectionStrings("SQLConnectionString").ConnectionString

        ' "WHERE 1 = 1" lets each optional filter be appended with AND no matmatter which filters
        ' are present. Only occurrences with OcorrenciaFinalDT set are returned, newest first.
        sql = "SELECT OcorrenciaID,  DtHr, '(' + TelefoneDDD + ') ' + TelefoneNM AS Telefone, OcorrenciaApelido  FROM Ocorrencia " _
                + " WHERE 1 = 1 "
        'GERAMOS O FILTRO DE ORIGEM, CASO A ORIGEM SEJA DIFERENTE DE TODAS
        If orig_list.SelectedValue.ToString() <> "99" Then
            sql = sql & " AND OrigemOcoCOD = @ORIGEM "
        End If
        'GERAMOS O FILTRO DE DATA
        sql &= " AND (DtHr >= @DTINICIAL) " _
            & " AND (DtHr <= @DTFINAL) " _
            & " AND OcorrenciaFinalDT IS NOT NULL ORDER BY DtHr DESC "
        adapter = New Data.SqlClient.SqlDataAdapter(sql, connection)

        Try
            connection.Open()
            ' The parameter is added under the same condition as the clause, so the placeholders
            ' in the SQL and the parameters always match.
            If orig_list.SelectedValue.ToString() <> "99" Then
                adapter.SelectCommand.Parameters.Add("@ORIGEM", SqlDbType.Int).Value = origemOcorrenciaId
            End If

            adapter.SelectCommand.Parameters.Add("@DTINICIAL", SqlDbType.DateTime).Value = dataInicio
            adapter.SelectCommand.Parameters.Add("@DTFINAL", SqlDbType.DateTime).Value = dataFinal
            ' Fill adds the result as the first table, which the grid then binds to.
            adapter.Fill(ds)
            connection.Close()
            Listar_GridView.DataSource = ds.Tables(0)

        Catch ex As Exception
            ' On any error the exception text goes to the alert label and DataBind still runs.
            lbl_alerta.Text = ex.ToString
        End Try
        Listar_GridView.DataBind()

    End Sub

    ''' <summary>
    ''' Cria o paginador que controla a exibição das ocorrências
    ''' </summary>
    Protected Sub page(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' Each page change runs the whole query again against the database and then binds the
        ' requested page.
        Listar_GridView.PageIndex = e.NewPageIndex
        Pesquisar()
    End Sub


    Protected Sub btn_GerarRelatorio_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Redireciona para a pagina de relatório
    ''' </summary>
    Protected Sub btnPesquisaRel_Click(sender As Object, e As EventArgs)
        ' The report page reads these two session keys. The values pass through as typed, without
        ' validation.
        Session("sDataInicial") = txt_dtInicio_rel.Text
        Session("sDataFinal") = txt_dtFinal_rel.Text
        Response.Redirect("relatorio.aspx")
    End Sub


    ''' <summary>
    ''' Efetua o logoff do usuário
    ''' </summary>
    Protected Function logoff(usuarioID As String) As Boolean
        logoff = False
        Dim sConn As String = ConfigurationManager.ConnectionStrings("SQLConnectionString").ToString
        Dim oConn As SqlConnection = New SqlConnection(sConn)
        Session("usuario") = Nothing
        ' One batch clears the logged flag and extension, deletes the operator's logged-in row,
        ' and stamps the exit time on the operator's most recent log row.
        Dim sSQL As String = " UPDATE OPERADORESDADOS SET LOGADO = 0, OPERADOR_RAMAL=NULL WHERE OPERADORID = @USUARIOID " _
                            & " DELETE FROM OPERADORESLOGADOS WHERE OPERADORID =  @USUARIOID " _
                            & " UPDATE  OPERADORESLOGS SET LOGSAIDT = @DATAPARAM " _
                            & " WHERE OPERADORID = @USUARIOID AND MOVIMENTACAODTHR =(SELECT  TOP 1 MOVIMENTACAODTHR FROM OPERADORESLOGS WHERE OPERADORID = @USUARIOID ORDER BY MOVIMENTACAODTHR DESC) "
        Dim oCommand As SqlCommand = New SqlCommand(sSQL, oConn)
        oCommand.CommandType = Data.CommandType.Text
        Dim agora As DateTime = DateTime.Now
        oCommand.Parameters.Add(New SqlParameter("@USUARIOID", usuarioID))
        oCommand.Parameters.Add(New SqlParameter("@DATAPARAM", agora))
        oConn.Open()
        ' ExecuteNonQuery returns the rows affected summed over all three statements. For example,
        ' 1 + 1 + 1 = 3 gives False, so the result is True only when the total is exactly 1.
        If oCommand.ExecuteNonQuery = 1 Then logoff = True

    End Function

    Protected Sub LinkButton1_Click(sender As Object, e As EventArgs)
        Response.Redirect("Alterar_Senha.aspx")
    End Sub

    ''' <summary>
    ''' These fields are shared across Pesquisar's steps. A fresh set exists for each page instance.
    ''' </summary>
    Dim ds As DataSet
    Dim sql As String
    Dim adapter As SqlDataAdapter
    Dim origemOcorrenciaId As Int64
    Dim dataInicio As DateTime
    Dim dataFinal As DateTime
End Class
