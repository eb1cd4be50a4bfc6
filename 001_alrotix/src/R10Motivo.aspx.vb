Imports alrotix.Classes
Imports System.Data
Imports System.Security.Permissions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Text

''' <summary>
''' Report page that filters by date range, tipo, motivo, genero and a set of municipios, and gets
''' its rows from Classes.Relatorio.MotivoGenero. The municipios are chosen by moving items between
''' box_municipio and box_municipio_selecionado. The same result table feeds GridRel, which is shown
''' and paged, and GridExcel, which is rendered only for the spreadsheet download.
''' </summary>
Public Class R10Motivo
    Inherits System.Web.UI.Page

    Protected WithEvents tx_dtInicial As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tx_dtFinal As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents dd_tipo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents dd_motivo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents dd_genero As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents box_municipio As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents bt_todos_municipio As Global.System.Web.UI.WebControls.Button
    Protected WithEvents bt_insere_municipio As Global.System.Web.UI.WebControls.Button
    Protected WithEvents bt_remove_municipio As Global.System.Web.UI.WebControls.Button
    Protected WithEvents bt_nenhum_municipio As Global.System.Web.UI.WebControls.Button
    Protected WithEvents box_municipio_selecionado As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents bt_pesquisar As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lb_aviso As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lit_titulo_relatorio As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lb_periodo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnExportExcel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdateProgressEnvio As Global.System.Web.UI.UpdateProgress
    Protected WithEvents GridRel As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents GridExcel As Global.System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' Holds the latest report table for the current request, and both grids bind to it. Because
    ''' the page object is rebuilt for each request, paging has to run the query again.
    ''' </summary>
    Dim tbGrid As New DataTable
    Dim RelTp As String
    ''' <summary>
    ''' January 1 of the current year at midnight, built from a day-first string. The matching end
    ''' value "31/12/&lt;year&gt;" only converts if the server culture reads the day first, because
    ''' there is no month 31.
    ''' </summary>
    Dim DtInicioPadrao As DateTime = Convert.ToDateTime("01/01/" & String.Format("{0:yyyy}", DateTime.Now) & " 0:0:0")
    Dim DtFinalPadrao As DateTime = Convert.ToDateTime("31/12/" & String.Format("{0:yyyy}", DateTime.Now) & " 23:59:59")

    'Necessario na Exportação Excel
    'permite imprimir varios objetos
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        'caso suba um dia!
        If tx_dtInicial.Text = String.Empty And tx_dtFinal.Text = String.Empty Then
            Dim agora As String = String.Format("{0:yyyy}", DateTime.Now)
            tx_dtInicial.Text = "01/01/" & agora
            tx_dtFinal.Text = "31/12/" & agora
        End If

        Dim DtInicio As DateTime
        Dim DtFinal As DateTime

        If Not Page.IsPostBack Then

            'tipo do motivo
            dd_tipo.DataSource = RelFiltro.CarregaTipos(Convert.ToDateTime(tx_dtInicial.Text), Convert.ToDateTime(tx_dtFinal.Text))
            dd_tipo.DataBind()
            dd_tipo.Items.Add(New ListItem("Todos", "0"))
            dd_tipo.SelectedValue = "0"

            ' genero
            dd_genero.DataSource = RelFiltro.CarregaGeneros(Convert.ToDateTime(tx_dtInicial.Text), Convert.ToDateTime(tx_dtFinal.Text))
            dd_genero.DataBind()
            dd_genero.Items.Add(New ListItem("Todos", "0"))
            dd_genero.SelectedValue = "0"

            'municipio
            box_municipio.DataSource = RelFiltro.CarregaMunicipios()
            box_municipio.DataBind()

            ' The first view always covers the current year. The period label is therefore built
            ' from the default fields and not from the text boxes.
            RelatorioPadrao()
            lb_periodo.Text = "Período de " & String.Format("{0:dd/MM/yyyy}", DtInicioPadrao) & " à " & String.Format("{0:dd/MM/yyyy}", DtFinalPadrao) & " - Gerado na data de " & String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)
        End If

    End Sub

    ''' <summary>
    ''' Moves every selected municipio to the chosen list. Each pass takes SelectedItem, which is
    ''' the first item still selected, and then removes it, so the next pass finds the next one. For
    ''' example, with A, B and C where A and C are selected, the indices are {0,2}: pass one moves A
    ''' and pass two moves C.
    ''' </summary>
    Protected Sub bt_insere_municipio_Click(sender As Object, e As EventArgs)
        Dim sDataInicio As String
        Dim sDataFinal As String
        Dim items As Integer()

        ' With nothing selected, both lists stay as they are.
        If box_municipio.SelectedItem Is Nothing Then
            Exit Sub
        End If

        sDataInicio = tx_dtInicial.Text.ToString.Trim
        sDataFinal = tx_dtFinal.Text.ToString.Trim

        'True se NADA DIGITADO
        If sDataInicio = "" OrElse sDataFinal = "" Then
            sDataInicio = DtInicioPadrao.ToString
            sDataFinal = DtFinalPadrao.ToString
        Else
            sDataInicio &= " 0:0:0"
            sDataFinal &= " 23:59:59"
        End If


        'MULTIPLE
        items = box_municipio.GetSelectedIndices
        For Each i As Integer In items
            Dim val As String
            Dim txt As String

            val = box_municipio.SelectedValue
            txt = box_municipio.SelectedItem.ToString

            box_municipio_selecionado.Items.Add(New ListItem(txt, val))
            box_municipio.Items.Remove(box_municipio.SelectedItem)
        Next


    End Sub

    ''' <summary>
    ''' Only the first selected item moves back, and it is added at the end of box_municipio, so the
    ''' list's earlier order is not restored.
    ''' </summary>
    Protected Sub bt_remove_municipio_Click(sender As Object, e As EventArgs)

        If box_municipio_selecionado.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Dim val As String = box_municipio_selecionado.SelectedValue
        Dim txt As String = box_municipio_selecionado.SelectedItem.ToString

        Dim sDataInicio As String
        Dim sDataFinal As String

        sDataInicio = tx_dtInicial.Text.ToString.Trim
        sDataFinal = tx_dtFinal.Text.ToString.Trim

        'True se NADA DIGITADO
        If sDataInicio = "" OrElse sDataFinal = "" Then
            sDataInicio = DtInicioPadrao.ToString
            sDataFinal = DtFinalPadrao.ToString

        Else
            sDataInicio &= " 0:0:0"
            sDataFinal &= " 23:59:59"

        End If

        box_municipio.Items.Add(New ListItem(txt, val))
        box_municipio_selecionado.Items.Remove(box_municipio_selecionado.SelectedItem)

    End Sub

    ''' <summary>
    ''' The same ListItem objects are added to the chosen list, and only then is the source emptied.
    ''' </summary>
    Protected Sub bt_todos_municipio_Click(sender As Object, e As EventArgs)
        Dim sDataInicio As String
        Dim sDataFinal As String

        sDataInicio = tx_dtInicial.Text.ToString.Trim
        sDataFinal = tx_dtFinal.Text.ToString.Trim

        'True se NADA DIGITADO
        If sDataInicio = "" OrElse sDataFinal = "" Then
            sDataInicio = DtInicioPadrao.ToString
            sDataFinal = DtFinalPadrao.ToString

        Else
            sDataInicio &= " 0:0:0"
            sDataFinal &= " 23:59:59"

        End If

        For Each item As ListItem In box_municipio.Items
            box_municipio_selecionado.Items.Add(item)
        Next
        box_municipio.Items.Clear()
    End Sub

    ''' <summary>
    ''' Reloads the full municipio list for the typed period, or for the current year when either
    ''' box is blank, and clears every chosen municipio.
    ''' </summary>
    Protected Sub bt_nenhum_municipio_Click(sender As Object, e As EventArgs)
        Dim sDataInicio As String
        Dim sDataFinal As String

        sDataInicio = tx_dtInicial.Text.ToString.Trim
        sDataFinal = tx_dtFinal.Text.ToString.Trim

        'True se NADA DIGITADO
        If sDataInicio = "" OrElse sDataFinal = "" Then
            sDataInicio = DtInicioPadrao.ToString
            sDataFinal = DtFinalPadrao.ToString

        Else
            sDataInicio &= " 0:0:0"
            sDataFinal &= " 23:59:59"

        End If
        ' The dates are converted with the server culture: typed text gets its times appended
        ' first, while the defaults go through DateTime.ToString and back.
        box_municipio.DataSource = RelFiltro.CarregaMunicipios(Convert.ToDateTime(sDataInicio), Convert.ToDateTime(sDataFinal), True)
        box_municipio.DataBind()

        box_municipio_selecionado.Items.Clear()
    End Sub

    Protected Sub dd_tipo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dd_tipo.SelectedIndexChanged
        Dim dtInicio As DateTime
        Dim dtFim As DateTime

        If tx_dtInicial.Text = String.Empty And tx_dtFinal.Text = String.Empty Then
            Dim agora As String = String.Format("{0:yyyy}", DateTime.Now)
            dtInicio = Convert.ToDateTime("01/01/" & agora)
            dtFim = Convert.ToDateTime("31/12/" & agora & " 23:59:59")
        Else
            dtInicio = Convert.ToDateTime(tx_dtInicial.Text)
            dtFim = Convert.ToDateTime(tx_dtFinal.Text & " 23:59:59")
        End If

        'motivo
        dd_motivo.DataSource = RelFiltro.CarregaMotivos(Convert.ToInt32(dd_tipo.SelectedValue), dtInicio, dtFim)
        dd_motivo.DataBind()
        dd_motivo.Items.Add(New ListItem("Todos", "0"))
        dd_motivo.SelectedValue = "0"
        dd_motivo.Enabled = True
    End Sub

    ''' <summary>
    ''' Default report: the current year, the chosen municipios, motivo 0 and the selected genero.
    ''' The strings are converted to DateTime implicitly, using the server culture.
    ''' </summary>
    Protected Sub RelatorioPadrao()
        tbGrid.Clear()
        lb_aviso.Visible = False

        'municipio
        Dim municipios As String = getMunicipios()

        Dim DtInicio As DateTime
        Dim DtFinal As DateTime
        Dim agora As String = String.Format("{0:yyyy}", DateTime.Now)

        DtInicio = "01/01/" & agora
        DtFinal = "31/12/" & agora & " 23:59:59"
        tbGrid = Classes.Relatorio.MotivoGenero(DtInicio, DtFinal, municipios, 0, dd_genero.SelectedValue)

        GridRel.DataSource = tbGrid
        GridRel.DataBind()

        ' The last row of the table gets the "negrito" style.
        If GridRel.Rows.Count > 0 Then
            Dim count As Integer = GridRel.Rows.Count - 1
            GridRel.Rows(count).CssClass = "negrito"
        End If

        GridExcel.DataSource = tbGrid
        GridExcel.DataBind()

    End Sub

    ''' <summary>
    ''' If both dates are empty the search uses the current year. If both are filled, the start gets
    ''' 0:0:0 and the end 23:59:59. If only one is filled, neither is changed, so the empty one is
    ''' caught by the check below and gets its own message.
    ''' </summary>
    Protected Sub bt_pesquisar_Click(sender As Object, e As EventArgs)

        Dim sDataInicio As String = tx_dtInicial.Text.ToString.Trim
        Dim sDataFinal As String = tx_dtFinal.Text.ToString.Trim

        Dim municipios As String = getMunicipios()
        Dim dtValidaInicio As DateTime
        Dim dtValidaFinal As DateTime

        ' The danger styling from an earlier failed attempt is cleared before checking again.
        tx_dtInicial.CssClass = "form-control input-sm"
        tx_dtFinal.CssClass = "form-control input-sm"

        'True se NADA DIGITADO
        If sDataInicio = "" AndAlso sDataFinal = "" Then
            Dim agora As String = String.Format("{0:yyyy}", DateTime.Now)
            sDataInicio = "01/01/" & agora
            sDataFinal = "31/12/" & agora & " 23:59:59"
        ElseIf sDataInicio <> "" AndAlso sDataFinal <> "" Then
            sDataInicio &= " 0:0:0"
            sDataFinal &= " 23:59:59"
        End If

        If sDataInicio = "" OrElse sDataFinal = "" Then

            If sDataInicio = "" Then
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
        ElseIf Not DateTime.TryParse(sDataInicio, dtValidaInicio) OrElse Not DateTime.TryParse(sDataFinal, dtValidaFinal) Then
            lb_aviso.Text = "Data Inválida"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            tx_dtFinal.CssClass += " alert-danger"
            Exit Sub
        ElseIf dtValidaInicio > dtValidaFinal Then
            lb_aviso.Text = "Inconsistência na seleção das datas"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            tx_dtFinal.CssClass += " alert-danger"
            Exit Sub
        End If

        ' The typed dates are HTML-encoded because the label text is written out as HTML, which is
        ' also why the accented characters here use entities.
        lb_periodo.Text = "Per&iacute;odo de " & HttpUtility.HtmlEncode(sDataInicio.ToString()) & " &agrave; " & HttpUtility.HtmlEncode(sDataFinal.ToString) & " - Gerado na data de " & String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)

        tbGrid.Clear()
        lb_aviso.Visible = False

        'Motivo
        '-------------------
        Dim motivoID As Integer
        ' dd_motivo has no items until a tipo is picked, so its value may not be numeric, and then
        ' 0 is sent.
        If IsNumeric(dd_motivo.SelectedValue) Then
            motivoID = dd_motivo.SelectedValue
        Else
            motivoID = 0
        End If

        tbGrid = Classes.Relatorio.MotivoGenero(sDataInicio, sDataFinal, municipios, motivoID, dd_genero.SelectedValue)

        GridRel.DataSource = tbGrid
        GridRel.DataBind()

        ' Fewer than 40 rows means the last row on the page is the table's last row. Otherwise
        ' that row is bolded only when GridRel shows its final page.
        If GridRel.Rows.Count > 0 Then

            If GridRel.Rows.Count < 40 Then
                Dim count As Integer = GridRel.Rows.Count - 1
                GridRel.Rows(count).CssClass = "negrito"
            Else
                If GridRel.PageIndex = GridRel.PageCount - 1 Then
                    Dim count As Integer = GridRel.Rows.Count - 1
                    GridRel.Rows(count).CssClass = "negrito"
                End If
            End If

        End If
        GridExcel.DataSource = tbGrid
        GridExcel.DataBind()
    End Sub

    ''' <summary>
    ''' Paging runs the full search again with the new page index, so the values currently in the
    ''' filter boxes apply to the new page.
    ''' </summary>
    Protected Sub GridRel_PageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        GridRel.PageIndex = e.NewPageIndex
        bt_pesquisar_Click(sender, e)
    End Sub

    'Grid
    Protected Sub GridRel_DataBound(sender As Object, e As EventArgs)
        Dim ColEsp As Integer

        ' ColEsp is 1 in either branch, so only column 0 is merged.
        If box_municipio_selecionado.Items.Count > 0 Then
            ColEsp = 1
        Else
            ColEsp = 1
        End If

        For rowIndex As Integer = GridRel.Rows.Count - 2 To 0 Step -1
            Dim gridrow As GridViewRow = GridRel.Rows(rowIndex)
            Dim gridrownext As GridViewRow = GridRel.Rows(rowIndex + 1)

            For i = 0 To ColEsp - 1
                If gridrownext.Cells(i).Text = "zTOTAL" Then
                    gridrownext.Cells(i).Text = ("TOTAL")
                End If
                If gridrownext.Cells(i).Text = "zSUBTOTAL" Then
                    gridrownext.Cells(i).Text = ("")
                End If

                If gridrow.Cells(i).Text = gridrownext.Cells(i).Text Then
                    gridrow.RowIndex.ToString()
                    If gridrow.ToString <> ("0") Then
                        If gridrownext.Cells(i).RowSpan < 2 Then
                            gridrow.Cells(i).RowSpan = 2
                        Else
                            gridrow.Cells(i).RowSpan = (gridrownext.Cells(i).RowSpan + 1)
                        End If
                        gridrownext.Cells(i).Visible = False
                    End If
                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Joins the chosen municipio values into a comma-separated list of quoted values. For example,
    ''' values 10 and 20 give '10','20', and after the loop the trailing comma is removed. With
    ''' nothing chosen the loop is skipped and an empty string is returned.
    ''' </summary>
    Function getMunicipios() As String
        Dim arrayMunicipios(box_municipio_selecionado.Items.Count - 1) As String
        Dim textMunicipios As String = String.Empty
        Dim count As Integer = box_municipio_selecionado.Items.Count
        If (count > 0) Then
            For x As Integer = 0 To count - 1
                arrayMunicipios(x) = box_municipio_selecionado.Items.Item(x).Value
                textMunicipios += "'" & box_municipio_selecionado.Items.Item(x).Value & "',"
            Next
            textMunicipios = textMunicipios.Remove(textMunicipios.Length - 1)
        End If

        Return textMunicipios
    End Function

    ''' <summary>
    ''' Sends a line with the issue time, line breaks and the rendered GridExcel HTML as
    ''' relatorio.xls in ISO-8859-1. Response.End ends the request, so the rest of the page is not
    ''' added to the file.
    ''' </summary>
    Protected Sub btnExportExcel_Click(sender As Object, e As EventArgs)

        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
        HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename= relatorio.xls")

        Response.ContentEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        ' The grid is made visible for rendering, and view state is turned off so that it does not
        ' go into the file.
        GridExcel.Visible = True
        GridExcel.EnableViewState = False

        Dim tw As New System.IO.StringWriter()
        Dim hw As New System.Web.UI.HtmlTextWriter(tw)

        hw.InnerWriter.WriteLine("Emitido em : " & DateTime.Now.ToString)
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")
        GridExcel.RenderControl(hw)
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        HttpContext.Current.Response.Write(tw.ToString())
        HttpContext.Current.Response.End()
        GridExcel.Visible = False

    End Sub

    ''' <summary>
    ''' Runs only once both dates hold text, and adds the times so the range covers whole days. If
    ''' either date fails to convert, the search button is disabled until a valid pair is typed. On
    ''' success, the municipio lists are rebuilt for the new period.
    ''' </summary>
    Protected Sub tx_Data_TextChanged(sender As Object, e As EventArgs)

        If (tx_dtInicial.Text.ToString <> "" AndAlso tx_dtFinal.Text.ToString <> "") Then
            Dim DtInicio As DateTime
            Dim DtFinal As DateTime

            tx_dtInicial.CssClass = "form-control input-sm"
            tx_dtFinal.CssClass = "form-control input-sm"
            bt_pesquisar.Enabled = True
            lb_aviso.Visible = False

            Try
                DtInicio = Convert.ToDateTime(tx_dtInicial.Text.ToString & " 0:0:0")
                DtFinal = Convert.ToDateTime(tx_dtFinal.Text.ToString & " 23:59:59")
            Catch
                lb_aviso.Text = "Data Inválida"
                tx_dtInicial.CssClass += " alert-danger"
                tx_dtFinal.CssClass += " alert-danger"
                lb_aviso.Visible = True
                bt_pesquisar.Enabled = False
                Exit Sub
            End Try

            CarregaBoxes(DtInicio, DtFinal)

        End If

    End Sub

    ''' <summary>
    ''' Clears the chosen municipios and reloads the full list for the period, so any earlier choice
    ''' is lost whenever a date changes.
    ''' </summary>
    Protected Sub CarregaBoxes(ByVal dtInicio As DateTime, ByVal dtFinal As DateTime)
        box_municipio_selecionado.Items.Clear()
        box_municipio.DataSource = RelFiltro.CarregaMunicipios(dtInicio, dtFinal, True)
        box_municipio.DataBind()
    End Sub


End Class
