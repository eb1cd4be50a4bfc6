' Builds a response-time report for occurrences over a date range, optionally narrowed by
' municipality and occurrence text, and shows it in a paged grid with an Excel download. On first
' load the range defaults to the last 30 days: the municipality list is loaded for that range, the
' report is queried and the period label is set. A search validates the typed dates, queries again
' and binds both GridRel and GridExcel to the same DataTable, which the export then renders.
' Changing a date reloads the municipality list, and paging reruns the search so the current
' filters apply again.
Imports alrotix.Classes
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web


Public Class R8TempoRespostaOcorrencia : Inherits System.Web.UI.Page
    ''' <summary>
    ''' Each request builds a new page instance, so this table starts empty on every postback and
    ''' results are always fetched again.
    ''' </summary>
    Dim tbGrid As DataTable = New DataTable
    Dim RelTp As String


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not IsPostBack Then
            Dim dtInicio As Date
            ' The default range ends at the current moment and starts exactly 30 days earlier,
            ' time of day included.
            Dim dtFinal As Date = Date.Now
            dtInicio = dtFinal.AddDays(-30)

            CarregaBoxes(dtInicio, dtFinal)
            RelatorioPadrao(dtInicio, dtFinal)
            lb_periodo.Text = "Período de " & String.Format("{0:dd/MM/yyyy}", dtInicio) & " à " & String.Format("{0:dd/MM/yyyy}", dtFinal) & " - Gerado na data de " & String.Format("{0:dd/MM/yyyy HH:mm:ss}", Date.Now)
        End If
    End Sub

    Protected Sub RelatorioPadrao(dtInicio As Date, dtFinal As Date)
        tbGrid.Clear()
        lb_aviso.Visible = False

        Dim mun As String = dd_municipio.SelectedValue.ToString()


        ' The default report applies no occurrence filter.
        tbGrid = Classes.Relatorio.TempoRespostaOcorrencia(1, dtInicio, dtFinal, mun, "")     ' carrega o grid do relatório

        GridRel.DataSource = tbGrid
        GridRel.DataBind()

        GridExcel.DataSource = tbGrid
        GridExcel.DataBind()

    End Sub

    Protected Sub bt_pesquisar_Click(sender As Object, e As EventArgs)

        Dim dtInicio As String = tx_dtInicial.Text.ToString.Trim
        Dim dtFinal As String = tx_dtFinal.Text.ToString.Trim
        Dim ocorrencia As String = tx_ocorencia.Text.ToString.Trim

        tx_dtInicial.CssClass = "form-control input-sm"
        tx_dtFinal.CssClass = "form-control input-sm"

        ' A blank end date means now; a typed day gets 23:59:59 appended, so that whole day is
        ' included.
        If dtFinal.Length < 1 Then
            dtFinal = Date.Now.ToString
        Else
            dtFinal = dtFinal & " " & "23:59:59"
        End If

        ' A blank start date means 30 days before now; a typed day starts at 00:00:01, so entries
        ' stamped exactly at midnight fall outside the range.
        If dtInicio.Length < 1 Then
            dtInicio = Date.Now.AddDays(-30).ToString
        Else
            dtInicio = dtInicio & " " & "00:00:01"
        End If


        If dtInicio = "" Or dtFinal = "" Then
            If dtInicio = "" Then
                lb_aviso.Text = "Preencha a Data inicial"
                lb_aviso.Visible = True
                tx_dtInicial.CssClass += " alert-danger"
            Else
                lb_aviso.Text = "Preencha a Data Final"
                lb_aviso.Visible = True
                tx_dtFinal.CssClass += " alert-danger"
            End If
            Exit Sub
        ElseIf Not IsDate(dtInicio) OrElse Not IsDate(dtFinal) Then
            lb_aviso.Text = "Data Inválida"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            tx_dtFinal.CssClass += " alert-danger"
            Exit Sub
        ElseIf Convert.ToDateTime(dtInicio) > Convert.ToDateTime(dtFinal) Then
            lb_aviso.Text = "Inconsistência na seleção das datas"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            tx_dtFinal.CssClass += " alert-danger"
            Exit Sub
        End If
        tbGrid.Clear()
        lb_aviso.Visible = False
        lb_periodo.Text = "Período de " & String.Format("{0:dd/MM/yyyy}", Convert.ToDateTime(dtInicio)) & " à " & String.Format("{0:dd/MM/yyyy}", Convert.ToDateTime(dtFinal)) & " - Gerado na data de " & String.Format("{0:dd/MM/yyyy HH:mm:ss}", Date.Now)


        Dim mun As String = dd_municipio.SelectedValue.ToString()

        ' Unlike the default load, the typed occurrence text is passed as the last filter, and the
        ' dates go as the composed strings.
        tbGrid = Classes.Relatorio.TempoRespostaOcorrencia(1, dtInicio, dtFinal, mun, ocorrencia)     ' carrega o grid do relatório

        GridRel.DataSource = tbGrid
        GridRel.DataBind()
        If GridRel.Rows.Count > 0 Then
            Dim ultimaLinha As Integer
            If GridRel.Rows.Count < 40 Then
                ultimaLinha = GridRel.Rows.Count - 1
            ElseIf GridRel.PageIndex = GridRel.PageCount - 1 Then
                ultimaLinha = GridRel.Rows.Count - 1
            End If
        End If
        ' Both grids are bound to the same result.
        GridExcel.DataSource = tbGrid
        GridExcel.DataBind()

    End Sub

    ''' <summary>
    ''' The new page index must be set before rebinding, because the search is rerun from the
    ''' current text box values.
    ''' </summary>
    Protected Sub GridRel_PageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        GridRel.PageIndex = e.NewPageIndex
        bt_pesquisar_Click(sender, e)
    End Sub

    Protected Sub btnExportExcel_Click(sender As Object, e As EventArgs)

        ' The response is replaced with an HTML table sent under an Excel content type and an
        ' attachment header, which Excel opens as a spreadsheet.
        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
        HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename= relatorio.xls")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        ' A control with Visible set to False renders no markup, so the grid is shown before
        ' rendering it.
        GridExcel.Visible = True
        GridExcel.EnableViewState = False

        Dim objStringWriter As New IO.StringWriter()
        Dim objHtmlTextWriter As New HtmlTextWriter(objStringWriter)

        ' A timestamp line and blank lines frame the table in the download.
        objHtmlTextWriter.InnerWriter.WriteLine("Emitido em : " & Date.Now.ToString)
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        GridExcel.RenderControl(objHtmlTextWriter)
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")


        HttpContext.Current.Response.Write(objStringWriter.ToString())
        ' Ending the response keeps the rest of the page markup out of the file.
        HttpContext.Current.Response.End()
        GridExcel.Visible = False
    End Sub

    ''' <summary>
    ''' Left empty so that rendering GridExcel outside the page's server form does not raise the
    ''' form check.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)

    End Sub

    ''' <summary>
    ''' Runs only when both dates are filled, parsing them with start and end times to refresh the
    ''' municipality list for that range.
    ''' </summary>
    Protected Sub tx_Data_TextChanged(sender As Object, e As EventArgs)

        If tx_dtInicial.Text.ToString <> "" And tx_dtFinal.Text.ToString <> "" Then
            tx_dtInicial.CssClass = "form-control input-sm"
            tx_dtFinal.CssClass = "form-control input-sm"
            bt_pesquisar.Enabled = True
            lb_aviso.Visible = False
            Try
                Dim dataini As Date
                Dim datafin As Date

                dataini = Convert.ToDateTime(tx_dtInicial.Text.ToString & " " & "0:0:0")
                datafin = Convert.ToDateTime(tx_dtFinal.Text.ToString & " " & "23:59:59")
                CarregaBoxes(dataini, datafin)

            Catch ex As FormatException
                ' An unparsable date disables the search button; it is enabled again only by a
                ' later change in which both dates parse.
                lb_aviso.Text = "Data Inválida"
                tx_dtInicial.CssClass += " alert-danger"
                tx_dtFinal.CssClass += " alert-danger"
                lb_aviso.Visible = True
                bt_pesquisar.Enabled = False
            End Try

        End If
    End Sub

    Protected Sub CarregaBoxes(dtInicio As Date, dtFinal As Date)

        dd_municipio.DataSource = RelFiltro.CarregaMunicipiosTempoResposta(dtInicio, dtFinal)
        dd_municipio.DataBind()
        Dim liTodos As ListItem = New ListItem("TODOS", 0)
        liTodos.Selected = True
        dd_municipio.Items.Add(liTodos)
        dd_municipio.SelectedValue = 0

    End Sub

End Class
