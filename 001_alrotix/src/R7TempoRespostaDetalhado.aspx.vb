' Runs a detailed response-time report page: on first load it fills the municipality filter and
' shows the report for the default period, and on each search it checks the start date, derives
' the end date from the chosen interval and queries again. Each result table goes into tbGrid and
' is bound to two grids: GridRel, which is shown and paged, and GridExcel, which the export
' handler renders as an .xls download. Paging reruns the search handler, so the date boxes must
' still pass its checks when the user changes page. Editing the date boxes reloads the
' municipality list for that range.
Imports System.Text
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class R7TempoRespostaDetalhado
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the latest report table for the current request only; each first load or search
    ''' replaces it with the table returned by TempoRespostaDetalhado.
    ''' </summary>
    Dim tbGrid As DataTable = New DataTable()
    Dim RelTp As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not IsPostBack Then
            dd_municipio.DataSource = Classes.RelFiltro.CarregaMunicipiosTempoResposta()
            dd_municipio.DataBind()
            Dim liTodos As New ListItem("TODOS", CStr(0))
            liTodos.Selected = True
            dd_municipio.Items.Add(liTodos)
            dd_municipio.SelectedValue = CStr(0)
            RelatorioPadrao()
            lb_periodo.Text = "Período de " + _
            String.Format("{0:dd/MM/yyyy}", Classes.RelFiltro.DtInicioPadrao()) + " à " + _
            String.Format("{0:dd/MM/yyyy}", Classes.RelFiltro.DtFinalPadrao()) + " - Gerado na data de " + _
            String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)
        End If
    End Sub

    Protected Sub RelatorioPadrao()
        tbGrid.Clear()
        lb_aviso.Visible = False
        Dim cboMunicipioValue = dd_municipio.SelectedValue.ToString()
        ' isMes is True only when the selected option's value is exactly "mes"; any other choice
        ' passes False.
        Dim isMes As Boolean = IIf(rd_dateType.Text = "mes", True, False)
        tbGrid = Classes.Relatorio.TempoRespostaDetalhado(1, Classes.RelFiltro.DtInicioPadrao(), Classes.RelFiltro.DtFinalPadrao(), cboMunicipioValue, isMes)
        GridRel.DataSource = tbGrid
        GridRel.DataBind()

        GridExcel.DataSource = tbGrid
        GridExcel.DataBind()
    End Sub

    Protected Sub bt_pesquisar_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim DtInicio = tx_dtInicial.Text.ToString.Trim
        Dim DtFinal As String
        Dim intervalo = rd_dateType.SelectedValue.ToString()
        ' An empty start box falls back to the default start date, while a typed date gets
        ' 00:00:01 appended, so DtInicio carries a time part before it reaches geraDataFinal and
        ' the query.
        If DtInicio.Length < 1 Then
            DtInicio = Classes.RelFiltro.DtInicioPadrao.ToString()
        Else
            DtInicio = DtInicio + " 00:00:01"
        End If

        ' The end date is derived from the start date and the chosen interval. The text typed in
        ' tx_dtFinal is not used here. An unreadable start date is kept as it is, for the check
        ' below to report.
        DtFinal = If(IsDate(DtInicio), Classes.RelFiltro.geraDataFinal(DtInicio, intervalo), DtInicio)

        tx_dtInicial.CssClass = "form-control input-sm"
        tx_dtFinal.CssClass = "form-control input-sm"

        ' Each branch flags only the box it names and stops before any query is made.
        If DtInicio = "" OrElse DtFinal = "" Then
            If DtInicio = "" Then
                lb_aviso.Text = "Preencha a Data inicial"
                lb_aviso.Visible = True
                tx_dtInicial.CssClass += " alert-danger"
                Exit Sub
            Else
                lb_aviso.Text = "Preencha a Data Final"
                lb_aviso.Visible = True
                tx_dtFinal.CssClass += " alert-danger"
                Exit Sub
            End If
        End If

        ' Parsing follows the server culture; input it cannot read shows "Data Inválida".
        Dim dataIni As DateTime
        Dim dataFim As DateTime
        If Not DateTime.TryParse(DtInicio, dataIni) OrElse Not DateTime.TryParse(DtFinal, dataFim) Then
            lb_aviso.Text = "Data Inválida"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            Exit Sub
        End If
        ' Both boxes are flagged, though only the start date was typed, because the end date is
        ' derived from it.
        If dataIni > dataFim Then
            lb_aviso.Text = "Inconsistência na seleção das datas"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            tx_dtFinal.CssClass += " alert-danger"
            Exit Sub
        Else
            ' Remove(10) keeps the first ten characters, which is the date part when the text
            ' starts in a ten-character form such as dd/MM/yyyy, so the appended time is dropped.
            lb_periodo.Text = "Período de " + _
            DtInicio.Remove(10) + " à " + _
            DtFinal.Remove(10) + " - Gerado na data de " + _
            String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)

            tbGrid.Clear()
            lb_aviso.Visible = False
            Dim cboMunicipioValue = dd_municipio.SelectedValue.ToString()
            Dim isMes As Boolean = IIf(rd_dateType.Text = "mes", True, False)
            ' Unlike the first load, the query receives the strings DtInicio and DtFinal, not the
            ' parsed DateTime values.
            tbGrid = Classes.Relatorio.TempoRespostaDetalhado(1, DtInicio, DtFinal, cboMunicipioValue, isMes)
            GridRel.DataSource = tbGrid
            GridRel.DataBind()

            If GridRel.Rows.Count > 0 Then
                Dim i As Integer
                If GridRel.Rows.Count < 40 Then
                    i = GridRel.Rows.Count - 1
                ElseIf GridRel.PageIndex = GridRel.PageCount - 1 Then
                    i = GridRel.Rows.Count - 1
                End If
            End If
            ' Rebound on every search, so the export matches the current results.
            GridExcel.DataSource = tbGrid
            GridExcel.DataBind()
        End If

    End Sub

    Protected Sub GridRel_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' Setting PageIndex before rerunning the search makes the rebind show the new page; if the
        ' search stops on a warning, no rebind happens.
        GridRel.PageIndex = e.NewPageIndex
        bt_pesquisar_Click(sender, e)
    End Sub

    Protected Sub GridRel_PreRender(sender As Object, e As System.EventArgs)
        ' Controls(0) of the grid is its inner table and that table's first child is the header
        ' row. Headers containing "_Qt" are hidden, and "_T" headers span two columns with the
        ' marker removed. "_Qt" is tested first, so a header with both markers is hidden. Columns
        ' stay aligned only when each spanned header is matched by one hidden header.
        Dim row As GridViewRow = DirectCast(DirectCast(sender, GridView).Controls(0).Controls(0), GridViewRow)

        Dim text As String
        Dim i As Integer
        For i = 0 To row.Cells.Count - 1 Step 1
            text = row.Cells(i).Text.ToString()
            If text.Contains("_Qt") Then
                row.Cells(i).Visible = False
            ElseIf text.Contains("_T") Then
                row.Cells(i).ColumnSpan = 2
                row.Cells(i).Text = row.Cells(i).Text.Replace("_T", "")
            End If
        Next i
    End Sub

    Protected Sub btnExportExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        System.Web.HttpContext.Current.Response.Clear()
        ' The response is cleared so that only the generated file is sent, and the attachment
        ' header makes the browser download it as relatorio.xls.
        System.Web.HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
        System.Web.HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename= relatorio.xls")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        ' GridExcel holds the rows from its last binding on an earlier request; it is made visible
        ' only so RenderControl outputs it.
        GridExcel.Visible = True
        GridExcel.EnableViewState = False

        Dim objStringWriter As New StringWriter()
        Dim objHtmlTextWriter As New HtmlTextWriter(objStringWriter)


        objHtmlTextWriter.InnerWriter.WriteLine("Emitido em : " + DateTime.Now.ToString())
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")

        ' The grid's HTML table is written after the "Emitido em" line, so the downloaded .xls is
        ' HTML markup rather than a binary workbook.
        GridExcel.RenderControl(objHtmlTextWriter)

        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")

        System.Web.HttpContext.Current.Response.Write(objStringWriter.ToString())
        ' Response.End stops the request once the file is written, so no page markup is appended
        ' to the download.
        System.Web.HttpContext.Current.Response.End()

        GridExcel.Visible = False

    End Sub

    ''' <summary>
    ''' Left empty so GridExcel.RenderControl can render outside the page's server form; the base
    ''' method throws in that case.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(control As Control)

    End Sub

#Region "Relatorio analitico"
    Protected Sub tx_Data_TextChanged(sender As Object, e As EventArgs)


        ' Verifica se o Text Box esta vazio
        If Not tx_dtInicial.Text.ToString() = "" AndAlso Not tx_dtFinal.Text.ToString = "" Then
            ' Verifica se as datas são validas

            tx_dtInicial.CssClass = "form-control input-sm"
            tx_dtFinal.CssClass = "form-control input-sm"

            bt_pesquisar.Enabled = True
            lb_aviso.Visible = False
            Try
                ' Start gets midnight and end gets 23:59:59 so the municipality list covers both
                ' whole days; Convert.ToDateTime follows the server culture and throws
                ' FormatException on unreadable text.
                Dim dataInicio As DateTime = Convert.ToDateTime(tx_dtInicial.Text.ToString() + " 0:0:0")
                Dim dataFinal As DateTime = Convert.ToDateTime(tx_dtFinal.Text.ToString() + " 23:59:59")

                CarregaBoxes(dataInicio, dataFinal)
            Catch ex As FormatException
                lb_aviso.Text = "Data Inválida"
                tx_dtInicial.CssClass += " alert-danger"
                tx_dtFinal.CssClass += " alert-danger"
                lb_aviso.Visible = True
                ' Search stays disabled until both boxes are filled and parse again.
                bt_pesquisar.Enabled = False
            End Try
        End If
    End Sub

    Protected Sub CarregaBoxes(dtInicio As DateTime, dtFinal As DateTime)
        ' Municipio
        dd_municipio.DataSource = Classes.RelFiltro.CarregaMunicipiosTempoResposta(dtInicio, dtFinal)
        dd_municipio.DataBind()
        dd_municipio.Items.Add(New ListItem("TODOS", CStr(0)))
        dd_municipio.SelectedValue = CStr(0)
    End Sub

#End Region

End Class
