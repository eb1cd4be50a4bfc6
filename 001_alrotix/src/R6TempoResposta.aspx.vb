' Builds a response-time report page from Relatorio.TempoResposta, bound both to an on-screen
' paged grid and to a hidden grid used for an Excel download. The first load uses the default
' RelFiltro period for the municipality list and the report. A search validates the typed start
' date, derives the end date with geraDataFinal from the selected date type, and queries again.
' Editing the start date reloads only the municipality list for the new range. Paging and
' exporting depend on the search handler and the rebinding, since the page keeps no table of its
' own between requests.
Imports System.Data
Imports System.IO
Imports alrotix.Classes
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class R6TempoResposta
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page instances are rebuilt on every request, so this table holds only the current request's
    ''' result and is refilled before each bind.
    ''' </summary>
    Dim tbGrid As New DataTable
    Dim RelTp As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not IsPostBack Then
            CarregaBoxes(RelFiltro.DtInicioPadrao, RelFiltro.DtFinalPadrao)
            RelatorioPadrao()

            lb_periodo.Text = "Período de " & String.Format("{0:dd/MM/yyyy}", RelFiltro.DtInicioPadrao()) & " à " & String.Format("{0:dd/MM/yyyy}", RelFiltro.DtFinalPadrao()) & " - Gerado na data de " & String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)
        End If
    End Sub


    Protected Sub RelatorioPadrao()
        tbGrid.Clear()
        lb_aviso.Visible = False
        Dim pIbge As String = dd_municipio.SelectedValue.ToString ' Pega Municipio Selecionado
        ' Grouping by month is chosen only when the selected date type value is exactly "mes"; any
        ' other value groups by period.
        Dim pGroupMes As Boolean = CType(IIf(rd_dateType.Text = "mes", True, False), Boolean) 'Filtrar por Mes ou Periodo
        tbGrid = Classes.Relatorio.TempoResposta(1, RelFiltro.DtInicioPadrao, RelFiltro.DtFinalPadrao, pIbge, pGroupMes)
        GridRel.DataSource = tbGrid
        GridRel.DataBind()

        ' The export grid gets the same table so that a later export renders the data that is
        ' currently shown.
        GridExcel.DataSource = tbGrid
        GridExcel.DataBind()

    End Sub


    Protected Sub bt_pesquisar_Click(sender As Object, e As EventArgs)
        Dim pDtInicial As String = tx_dtInicial.Text.ToString.Trim()
        Dim pDtFinal As String
        Dim pDateType As String = rd_dateType.SelectedValue.ToString

        ' An empty start date falls back to the default start; a typed one such as "dd/MM/yyyy"
        ' gets " 00:00:01" appended so it carries a time.
        If pDtInicial.Length < 1 Then
            pDtInicial = RelFiltro.DtInicioPadrao().ToString
        Else
            pDtInicial &= " 00:00:01"
        End If

        ' An unreadable start date is kept as it is, for the check below to report.
        pDtFinal = If(IsDate(pDtInicial), RelFiltro.geraDataFinal(pDtInicial, pDateType), pDtInicial)

        ' Styles are reset first so a red highlight from an earlier failed search does not remain
        ' once the dates become valid.
        tx_dtInicial.CssClass = "form-control input-sm"
        tx_dtFinal.CssClass = "form-control input-sm"

        If pDtInicial = "" OrElse pDtFinal = "" Then
            If pDtInicial = "" Then
                lb_aviso.Text = "Preencha a Data inicial"
                lb_aviso.Visible = True
                tx_dtInicial.CssClass &= " alert-danger"
            Else
                lb_aviso.Text = "Preencha a Data Final"
                lb_aviso.Visible = True
                tx_dtFinal.CssClass &= " alert-danger"
            End If

        ElseIf Not IsDate(pDtInicial) OrElse Not IsDate(pDtFinal) Then
            lb_aviso.Text = "Data Inválida"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass &= " alert-danger"
            tx_dtFinal.CssClass &= " alert-danger"
        ElseIf Convert.ToDateTime(pDtInicial) > Convert.ToDateTime(pDtFinal) Then
            lb_aviso.Text = "Inconsistência na seleção das datas"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass &= " alert-danger"
            tx_dtFinal.CssClass &= " alert-danger"
        Else
            ' Remove(10) keeps the first ten characters, which assumes the date text starts with a
            ' ten-character day/month/year part.
            lb_periodo.Text = "Período de " & pDtInicial.Remove(10) & " à " & pDtFinal.Remove(10) & " - Gerado na data de " & String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)
            tbGrid.Clear()
            lb_aviso.Visible = False
            Dim pIbge As String = dd_municipio.SelectedValue.ToString ' Pega Municipio Selecionado
            Dim pGroupMes As Boolean = CType(IIf(rd_dateType.Text = "mes", True, False), Boolean) ' Filtrar por Mes ou Periodo
            tbGrid = Classes.Relatorio.TempoResposta(1, pDtInicial, pDtFinal, pIbge, pGroupMes)
            GridRel.DataSource = tbGrid
            GridRel.DataBind()

            GridExcel.DataSource = tbGrid
            GridExcel.DataBind()

        End If
    End Sub

    Protected Sub GridRel_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        GridRel.PageIndex = e.NewPageIndex
        ' Paging reruns the whole search with the new page index, rereading the text boxes and
        ' dropdown, because the table is not kept between requests.
        bt_pesquisar_Click(sender, e)
    End Sub

    Protected Sub GridRel_PreRender(sender As Object, e As EventArgs)

        ' The first control of the GridView is its inner table, and that table's first row is
        ' taken as the header row.
        Dim head As GridViewRow = CType(DirectCast(sender, GridView).Controls(0).Controls(0), GridViewRow)

        Dim html As String

        For i As Integer = 0 To head.Cells.Count - 1
            html = head.Cells(i).Text.ToString
            ' Headers containing "_Qt" are hidden and headers containing "_T" span two cells with
            ' the suffix removed. A widened caption can fill the gap left by a hidden header, so
            ' the header stays as wide as the data rows; the "_Qt" test wins when both suffixes
            ' appear.
            If html.Contains("_Qt") Then
                head.Cells(i).Visible = False
            ElseIf html.Contains("_T") Then
                head.Cells(i).ColumnSpan = 2
                head.Cells(i).Text = head.Cells(i).Text.Replace("_T", "")
            End If
        Next
    End Sub


    Protected Sub btnExportExcel_Click(sender As Object, e As System.EventArgs)
        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
        ' The download is the grid's HTML served under an Excel content type and an .xls file
        ' name.
        HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename= relatorio.xls")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")

        ' A control with Visible set to False renders nothing, so the grid is shown just for this
        ' render.
        GridExcel.Visible = True
        GridExcel.EnableViewState = False

        Dim oStringWriter As StringWriter = New System.IO.StringWriter()
        Dim oHtmlTextWriter As HtmlTextWriter = New HtmlTextWriter(oStringWriter)
        oHtmlTextWriter.InnerWriter.WriteLine("Emitido em : " & DateTime.Now.ToString())
        oHtmlTextWriter.InnerWriter.WriteLine("<br/>")

        oHtmlTextWriter.InnerWriter.WriteLine("<br/>")

        oHtmlTextWriter.InnerWriter.WriteLine("<br/>")

        oHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        GridExcel.RenderControl(oHtmlTextWriter)
        oHtmlTextWriter.InnerWriter.WriteLine("<br/>")

        oHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        HttpContext.Current.Response.Write(oStringWriter.ToString())
        ' Ending the response stops the page's own markup from being appended after the exported
        ' HTML.
        HttpContext.Current.Response.End()
        GridExcel.Visible = False

    End Sub


    ''' <summary>
    ''' Left empty so that RenderControl on the grid does not raise the check that requires server
    ''' controls to sit inside a server form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub


    ''' <summary>
    ''' A start date that cannot be parsed disables the search button until a parsable date is
    ''' entered. Exceptions other than FormatException are not caught here.
    ''' </summary>
    Protected Sub tx_Data_TextChanged(sender As Object, e As EventArgs)
        Dim pDateType As String = rd_dateType.SelectedValue.ToString
        Dim dtFinal As New DateTime
        Dim dtInicio As New DateTime
        If tx_dtInicial.Text.ToString <> "" Then
            tx_dtInicial.CssClass = "form-control input-sm"
            bt_pesquisar.Enabled = True
            lb_aviso.Visible = False

            'verifica se a data é válida e se é necessário gerar uma data final(1 mês após data inicial)
            Try
                dtInicio = Convert.ToDateTime(tx_dtInicial.Text.ToString & " 0:00:01")
                dtFinal = RelFiltro.geraDataFinal(dtInicio, pDateType)
                CarregaBoxes(dtInicio, dtFinal)

            Catch ex As FormatException
                lb_aviso.Text = "Data Inválida"
                tx_dtInicial.CssClass &= " alert-danger"
                tx_dtFinal.CssClass &= " alert-danger"
                lb_aviso.Visible = True
                bt_pesquisar.Enabled = False
            End Try
        End If

    End Sub

    Protected Sub CarregaBoxes(dtInicio As DateTime, dtFinal As DateTime)

        ' Carrega Municipio
        Me.dd_municipio.DataSource = RelFiltro.CarregaMunicipiosTempoResposta(dtInicio, dtFinal)
        Me.dd_municipio.DataBind()

        ' Adiciona item TODOS
        Dim itemTodosM As New ListItem("TODOS", 0)
        itemTodosM.Selected = True
        dd_municipio.Items.Add(itemTodosM)
        dd_municipio.SelectedValue = 0 'seleciona Todos

    End Sub

End Class
