' Builds a report of received calls for a chosen period and set of municipalities, shown in a
' paged grid and exportable to Excel. On first load it fills the available-municipality list and
' shows the current year's report. Later postbacks move items between the available and selected
' lists, and any search or page change re-queries Relatorio.ChamadosRecebidos with the dates and
' the quoted list from getMunicipios. Every search binds both GridRel for display and the hidden
' GridExcel, which the export renders as HTML. Changing either date clears the selected list and
' reloads the available one for that period.
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports alrotix.Classes

Public Class R1ChamadasRecebidas
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        ' On postbacks the lists and grid are left to the event handlers, so this block must not
        ' rerun or it would rebind the list and lose the user's selection.
        If Not Page.IsPostBack Then
            'Carrega Select Municípios
            box_municipio.DataSource = RelFiltro.CarregaMunicipios()
            box_municipio.DataBind()

            'Carrega Relatório Padrão
            RelatorioPadrao()
            ' The label matches the fixed January-to-December range that RelatorioPadrao queries,
            ' taking the year from the server clock.
            lb_periodo.Text = "Período de 01/01/" & String.Format("{0:yyyy}", DateTime.Now) & " à 31/12/" & String.Format("{0:yyyy}", DateTime.Now) & " - Gerado na data de " & String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)
        End If

        
    End Sub

    Protected Sub bt_insere_municipio_Click(sender As Object, e As EventArgs)

        If box_municipio.SelectedItem IsNot Nothing Then

            ' GetSelectedIndices is read once, so the loop runs once per selected item. Each pass
            ' moves whichever selected item is now first, because removing it makes the next
            ' selected item the SelectedItem. With three selected, three passes move them in list
            ' order.
            For Each itens As Integer In box_municipio.GetSelectedIndices

                Dim valor As String = box_municipio.SelectedValue
                Dim texto As String = box_municipio.SelectedItem.ToString()

                box_municipio_selecionado.Items.Add(New ListItem(texto, valor))
                box_municipio.Items.Remove(box_municipio.SelectedItem)

            Next

        End If

    End Sub

    Protected Sub bt_remove_municipio_Click(sender As Object, e As EventArgs)
        ' Only the first selected item moves back per click, unlike the insert handler, which
        ' moves every selected one.
        If box_municipio_selecionado.SelectedItem IsNot Nothing Then

            Dim valor As String = box_municipio_selecionado.SelectedValue
            Dim texto As String = box_municipio_selecionado.SelectedItem.ToString()

            box_municipio.Items.Add(New ListItem(texto, valor))
            box_municipio_selecionado.Items.Remove(box_municipio_selecionado.SelectedItem)

        End If
    End Sub

    Protected Sub bt_todos_municipio_Click(sender As Object, e As EventArgs)

        'Seleciona Todos Os Municípios 
        For Each item As ListItem In box_municipio.Items

            ' Items are added here and the source is cleared after the loop, because removing them
            ' while enumerating the collection would break the For Each.
            box_municipio_selecionado.Items.Add(item)
        Next
        box_municipio.Items.Clear()

    End Sub

    Protected Sub bt_nenhum_municipio_Click(sender As Object, e As EventArgs)
        ' Reuses the date handler, which empties the selected list and reloads the available
        ' municipalities for the dates. Without both dates it loads none, so the whole list comes
        ' back as on the first load.
        tx_Data_TextChanged(sender, e)
        If tx_dtInicial.Text = "" OrElse tx_dtFinal.Text = "" Then
            box_municipio.DataSource = RelFiltro.CarregaMunicipios()
            box_municipio.DataBind()
        End If
    End Sub

    Protected Sub RelatorioPadrao()
        'Carrega Relatório
        Dim ano As String = String.Format("{0:yyyy}", DateTime.Now)
        Dim muns As String = getMunicipios()

        ' The day-first date strings are parsed with the current culture. The 23:59:59 end keeps
        ' calls from the year's last day in range, and an empty muns from getMunicipios is passed
        ' as is.
        GridRel.DataSource = Classes.Relatorio.ChamadosRecebidos(DateTime.Parse("01/01/" & ano), DateTime.Parse("31/12/" & ano & " 23:59:59"), muns)
        GridRel.DataBind()
        GridExcel.DataSource = GridRel.DataSource
        GridExcel.DataBind()

        'Exibe Coluna Total Por Coluna
        If GridRel.Rows.Count > 1 Then
            ' With one row or none, nothing is bolded. Fewer than 40 rows means the data fit on
            ' this page, so its last row is treated as the totals row; with 40 or more, only the
            ' last page's final row is bolded. For example, 12 rows bold row index 11, while page
            ' 1 of 3 bolds nothing.
            If GridRel.Rows.Count < 40 Then
                GridRel.Rows(GridRel.Rows.Count - 1).CssClass = "negrito"
            ElseIf GridRel.PageIndex = GridRel.PageCount - 1 Then
                GridRel.Rows(GridRel.Rows.Count - 1).CssClass = "negrito"
            End If
        End If
    End Sub
    Protected Sub OnPaging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The data source is not kept between requests, so changing page reruns the full search
        ' with the current filters to rebind the grid at the new index.
        GridRel.PageIndex = e.NewPageIndex
        bt_pesquisar_Click(sender, e)
    End Sub
    Protected Sub bt_pesquisar_Click(sender As Object, e As EventArgs)
        Dim dtInicial As String = tx_dtInicial.Text.ToString().Trim()
        Dim dtFinal As String = tx_dtFinal.Text.ToString().Trim()

        ' Both dates blank means the current year; a single blank date is left for ValidaData to
        ' report.
        If dtInicial = "" And dtFinal = "" Then
            Dim ano As String = String.Format("{0:yyyy}", DateTime.Now)
            dtInicial = "01/01/" & ano
            dtFinal = "31/12/" & ano
        End If
        If ValidaData(dtInicial, dtFinal) Then
            lb_periodo.Text = "Período de " & dtInicial & " à " & dtFinal & " - Gerado na data de " & String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)
            ' Appending the time bounds makes the final day inclusive: equal start and end dates
            ' give a range from midnight to 23:59:59 of that day.
            dtInicial = dtInicial & " 0:0:0"
            dtFinal = dtFinal & " 23:59:59"
            lb_aviso.Visible = False

            'Carrega Relatório
            Dim muns As String = getMunicipios()

            GridRel.DataSource = Classes.Relatorio.ChamadosRecebidos(Convert.ToDateTime(dtInicial), Convert.ToDateTime(dtFinal), muns)
            GridRel.DataBind()

            'Copia Para Grid Excel
            GridExcel.DataSource = GridRel.DataSource
            GridExcel.DataBind()

            'Exibe Coluna Total Por Coluna
            If GridRel.Rows.Count > 1 Then
                If GridRel.Rows.Count < 40 Then
                    GridRel.Rows(GridRel.Rows.Count - 1).CssClass = "negrito"
                ElseIf GridRel.PageIndex = GridRel.PageCount - 1 Then
                    GridRel.Rows(GridRel.Rows.Count - 1).CssClass = "negrito"
                End If
            End If
        Else
            ' The button stays disabled until a date change runs tx_Data_TextChanged, which
            ' re-enables it.
            bt_pesquisar.Enabled = False

        End If
    End Sub

    ''' <summary>
    ''' Returns the selected values single-quoted and joined by commas, with embedded quotes
    ''' doubled. For example, values A and O'B give 'A','O''B', and with nothing selected it returns
    ''' an empty string.
    ''' </summary>
    Public Function getMunicipios() As String
        Dim lista(0 To box_municipio_selecionado.Items.Count - 1) As String
        Dim municipios As String = String.Empty
        Dim count As Integer = box_municipio_selecionado.Items.Count

        If count > 0 Then
            For i As Integer = 0 To count - 1
                lista(i) = box_municipio_selecionado.Items(i).Value
                municipios = municipios & "'" & box_municipio_selecionado.Items(i).Value.Replace("'", "''") & "',"
            Next
            ' Drops the trailing comma added after the last value.
            municipios = municipios.Remove(municipios.Length - 1)
        End If

        Return municipios
    End Function
    Protected Sub GridRel_PageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        GridRel.PageIndex = e.NewPageIndex
        ' Same as OnPaging: rebinds through a fresh search at the new page.
        bt_pesquisar_Click(sender, e)
    End Sub
    Protected Sub btnExportExcel_Click(sender As Object, e As EventArgs)
        ' Clears the buffered page output so the response carries only the exported grid, sent as
        ' an attachment with an Excel content type.
        System.Web.HttpContext.Current.Response.Clear()
        System.Web.HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
        System.Web.HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename= relatorio.xls")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")

        ' GridExcel is made visible only for this render; the rows rendered are those from the
        ' last binding in RelatorioPadrao or bt_pesquisar_Click.
        GridExcel.Visible = True
        GridExcel.EnableViewState = False
        Dim objStringWriter As New System.IO.StringWriter()
        Dim objHtmlTextWriter As New System.Web.UI.HtmlTextWriter(objStringWriter)
        ' The file body is HTML: a timestamp line, spacing breaks, then the grid's table markup.
        objHtmlTextWriter.InnerWriter.WriteLine("Emitido em : " & System.DateTime.Now.ToString)
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        GridExcel.RenderControl(objHtmlTextWriter)
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")

        System.Web.HttpContext.Current.Response.Write(objStringWriter.ToString())
        ' Response.End stops the request here, so no page markup follows the export.
        System.Web.HttpContext.Current.Response.End()
        GridExcel.Visible = False
    End Sub

    ''' <summary>
    ''' Left empty so that RenderControl on GridExcel outside the page's server form does not throw
    ''' the form-check exception.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(control As Control)
    End Sub
    Protected Sub GridRel_RowDataBound(sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The totals row arrives labeled zTOTAL and is displayed as TOTAL.
            If e.Row.Cells(0).Text = "zTOTAL" Then
                e.Row.Cells(0).Text = "TOTAL"
            End If
        End If
    End Sub

    Protected Sub tx_Data_TextChanged(sender As Object, e As EventArgs)
        'Limpa box 
        box_municipio_selecionado.Items.Clear()

        Dim dtInicial As String = tx_dtInicial.Text.ToString()
        Dim dtFinal As String = tx_dtFinal.Text.ToString()

        ' Resets the error styling and the search button that ValidaData or a failed parse may
        ' have changed.
        tx_dtInicial.CssClass = "form-control input-sm"
        tx_dtFinal.CssClass = "form-control input-sm"
        bt_pesquisar.Enabled = True
        lb_aviso.Visible = False

        'Se Data Inicial != "" && Final != "" Carrega os Municipios
        If dtInicial <> "" AndAlso dtFinal <> "" Then
            Try
                ' Convert.ToDateTime uses the current culture, and text it cannot read raises the
                ' FormatException handled below.
                Dim tempDtInicial As DateTime = Convert.ToDateTime(tx_dtInicial.Text.ToString() & " 0:0:0")
                Dim tempDtFinal As DateTime = Convert.ToDateTime(tx_dtFinal.Text.ToString() & " 23:59:59")
                CarregaBox(tempDtInicial, tempDtFinal)

            Catch ex As FormatException
                lb_aviso.Text = "Data Inválida"
                tx_dtInicial.CssClass += " alert-danger"
                tx_dtFinal.CssClass += " alert-danger"
                lb_aviso.Visible = True
                bt_pesquisar.Enabled = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears the selection before rebinding the available list for the period, so no item is both
    ''' selected and available.
    ''' </summary>
    Protected Sub CarregaBox(dtInicio As DateTime, dtFinal As DateTime)

        box_municipio_selecionado.Items.Clear()

        'Carrega Select Municípios Através do Período
        box_municipio.DataSource = RelFiltro.CarregaMunicipios(dtInicio, dtFinal, False)
        box_municipio.DataBind()
    End Sub

    Protected Function ValidaData(dtInicial As String, dtFinal As String) As Boolean
        ' Styles are reset first so that a field corrected since the last error loses its
        ' highlight.
        tx_dtInicial.CssClass = "form-control input-sm"
        tx_dtFinal.CssClass = "form-control input-sm"
        ' The checks run in order: blanks, then unreadable dates, then a start after the end;
        ' equal dates pass. When both dates are blank, only the initial date is flagged.
        If dtInicial = "" Or dtFinal = "" Then
            'Se Uma das Data Esta Vazia
            If dtInicial = "" Then
                lb_aviso.Text = "Preencha a Data inicial"
                lb_aviso.Visible = True
                tx_dtInicial.CssClass += " alert-danger"
            Else
                lb_aviso.Text = "Preencha a Data Final"
                lb_aviso.Visible = True
                tx_dtFinal.CssClass += " alert-danger"
            End If
            Return False

        ElseIf Not IsDate(dtInicial) OrElse Not IsDate(dtFinal) Then
            lb_aviso.Text = "Data Inválida"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            tx_dtFinal.CssClass += " alert-danger"
            Return False
        ElseIf Convert.ToDateTime(dtInicial) > Convert.ToDateTime(dtFinal) Then

            lb_aviso.Text = "Inconsistência na seleção das datas"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            tx_dtFinal.CssClass += " alert-danger"
            Return False
        Else
            Return True
        End If
    End Function

End Class
