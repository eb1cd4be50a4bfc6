Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports alrotix.Classes
Imports System.IO


''' <summary>
''' Code-behind for one report page that serves three report types, chosen by the RelTP query value.
''' Users pick a period, move municipalities and vehicles between "available" and "selected" list
''' boxes, and the selections are sent as quoted code lists to Classes.Relatorio.EnvioVeiculos. The
''' result is bound both to the on-screen grid and to a hidden grid that is used for the Excel
''' export.
''' </summary>
Public Class R3EnvioVeiculos
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Report result. It is reassigned on every search, and the same table feeds GridRel and
    ''' GridExcel so the screen and the export show identical rows.
    ''' </summary>
    Dim tbGrid As New DataTable
    ''' <summary>
    ''' Report type from the query string. Page_Load sets it on every request, so it is valid in
    ''' RelatorioPadrao; bt_pesquisar_Click reads its own local copy instead.
    ''' </summary>
    Dim RelTp As String
    ''' <summary>
    ''' Default period start: 1 January of the current year at midnight. The text is built
    ''' day-first, so Convert.ToDateTime must read it under the current culture's date order.
    ''' </summary>
    Dim DtInicioPadrao As DateTime = Convert.ToDateTime("01/01/" & String.Format("{0:yyyy}", DateTime.Now) & " 0:0:0")
    ''' <summary>
    ''' Default period end: 31 December of the current year at 23:59:59, so the whole last day is
    ''' included.
    ''' </summary>
    Dim DtFinalPadrao As DateTime = Convert.ToDateTime("31/12/" & String.Format("{0:yyyy}", DateTime.Now) & " 23:59:59")

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            ' A missing RelTP makes Request return Nothing, and ToString then throws; the Catch
            ' below turns that into the same redirect to R3 that an unknown value gets.
            RelTp = Request("RelTP").ToString
            If RelTp = "R3" Then
                lit_titulo_relatorio.Text = "<h4 style='text-align: center; font-weight: bold;'>Relatório de Envio de " &
                    "Veículos pela Central de Regulação de Urgência</h4>"
            ElseIf RelTp = "R4" Then
                lit_titulo_relatorio.Text = "<h4 style='text-align: center; font-weight: bold;'>Relatório de Atendimento " &
                    "Pré Hospitalar pela Central de Regulação de Urgência</h4>"
            ElseIf RelTp = "R5" Then
                lit_titulo_relatorio.Text = "<h4 style='text-align: center; font-weight: bold;'>Relatório de Atendimento " &
                    "Inter Hospitalar pela Central de Regulação de Urgência</h4>"
            Else
                Response.Redirect("R3EnvioVeiculos.aspx?RelTP=R3")
            End If
        Catch
            Response.Redirect("R3EnvioVeiculos.aspx?RelTP=R3")
        End Try

        ' The filters and the initial report are loaded only on the first GET; postbacks keep the
        ' list box contents through view state.
        If Page.IsPostBack = False Then




            dd_unidadeMovel.DataSource = RelFiltro.CarregaTiposVeiculo
            dd_unidadeMovel.DataBind()
            dd_unidadeMovel.Items.Add(New ListItem("Todos", "0"))
            dd_unidadeMovel.SelectedValue = "0"


            box_municipio.DataSource = RelFiltro.CarregaMunicipios
            box_municipio.DataBind()


            ' No municipality is selected yet, so getMunicipios returns an empty string here and
            ' the vehicles are loaded for the default period only.
            box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios(), DtInicioPadrao, DtFinalPadrao)
            box_unidadeMovel.DataBind()


            RelatorioPadrao()

            lb_periodo.Text = "Período de " & String.Format("{0:dd/MM/yyyy}", DtInicioPadrao) & " à " &
                String.Format("{0:dd/MM/yyyy}", DtFinalPadrao) & " - Gerado na data de " &
                String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)


        End If


    End Sub

    ''' <summary>
    ''' Moves every highlighted municipality into the selected box, then reloads the available
    ''' vehicles for the new municipality set. The vehicle selection is cleared because it may no
    ''' longer match.
    ''' </summary>
    Protected Sub bt_insere_municipio_Click(sender As Object, e As EventArgs)
        If box_municipio.SelectedItem IsNot Nothing Then
            Dim dtInicio As String = tx_dtInicial.Text.ToString.Trim
            Dim dtFinal As String = tx_dtFinal.Text.ToString.Trim
            ' If either date box is empty, both dates fall back to the year defaults; otherwise
            ' each typed date is widened to cover the whole day.
            If dtInicio = "" Or dtFinal = "" Then
                dtInicio = DtInicioPadrao.ToString
                dtFinal = DtFinalPadrao.ToString
            Else
                dtInicio = dtInicio + " 0:0:0"
                dtFinal = dtFinal + " 23:59:59"
            End If

            ' GetSelectedIndices is only used for its count. Each pass moves the current first
            ' SelectedItem, and removing it makes the next highlighted item the new SelectedItem.
            ' For example, with three items highlighted, three passes move all three.
            For Each I As Integer In box_municipio.GetSelectedIndices
                Dim codigo As String = box_municipio.SelectedValue
                Dim valor As String = box_municipio.SelectedItem.ToString
                box_municipio_selecionado.Items.Add(New ListItem(valor, codigo))
                box_municipio.Items.Remove(box_municipio.SelectedItem)

            Next
            box_unidadeMovel_selecionada.Items.Clear()

            box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios(), Convert.ToDateTime(dtInicio), Convert.ToDateTime(dtFinal))
            box_unidadeMovel.DataBind()

        End If
    End Sub

    ''' <summary>
    ''' Moves only the single SelectedItem back to the available box, even if several are
    ''' highlighted, and then reloads the vehicles as the insert handler does.
    ''' </summary>
    Protected Sub bt_remove_municipio_Click(sender As Object, e As EventArgs)
        If box_municipio_selecionado.SelectedItem IsNot Nothing Then
            Dim codigo As String = box_municipio_selecionado.SelectedValue
            Dim valor As String = box_municipio_selecionado.SelectedItem.ToString

            Dim dtInicio As String = tx_dtInicial.Text.ToString.Trim
            Dim dtFinal As String = tx_dtFinal.Text.ToString.Trim
            If dtInicio = "" Or dtFinal = "" Then
                dtInicio = DtInicioPadrao.ToString
                dtFinal = DtFinalPadrao.ToString
            Else
                dtInicio = dtInicio + " 0:0:0"
                dtFinal = dtFinal + " 23:59:59"
            End If

            box_municipio.Items.Add(New ListItem(valor, codigo))
            box_municipio_selecionado.Items.Remove(box_municipio_selecionado.SelectedItem)
            box_unidadeMovel_selecionada.Items.Clear()

            box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios(), Convert.ToDateTime(dtInicio), Convert.ToDateTime(dtFinal))
            box_unidadeMovel.DataBind()

        End If
    End Sub

    Protected Sub bt_todos_municipio_Click(sender As Object, e As EventArgs)
        Dim dtInicio As String = tx_dtInicial.Text.ToString.Trim
        Dim dtFinal As String = tx_dtFinal.Text.ToString.Trim
        If dtInicio = "" Or dtFinal = "" Then
            dtInicio = DtInicioPadrao.ToString
            dtFinal = DtFinalPadrao.ToString
        Else
            dtInicio = dtInicio + " 0:0:0"
            dtFinal = dtFinal + " 23:59:59"
        End If


        ' Items are moved as the same ListItem objects, not copies. The source box is cleared only
        ' after the loop, so the collection being enumerated is not changed during the loop.
        For Each Item As ListItem In box_municipio.Items
            box_municipio_selecionado.Items.Add(Item)
        Next
        box_municipio.Items.Clear()

        box_unidadeMovel_selecionada.Items.Clear()

        ' Every municipality is now selected, so getMunicipios lists all their codes.
        box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios, Convert.ToDateTime(dtInicio), Convert.ToDateTime(dtFinal))
        box_unidadeMovel.DataBind()


    End Sub

    Protected Sub bt_nenhum_municipio_Click(sender As Object, e As EventArgs)
        Dim dtInicio As String = tx_dtInicial.Text.ToString.Trim
        Dim dtFinal As String = tx_dtFinal.Text.ToString.Trim
        If dtInicio = "" Or dtFinal = "" Then
            dtInicio = DtInicioPadrao.ToString
            dtFinal = DtFinalPadrao.ToString
        Else
            dtInicio = dtInicio + " 0:0:0"
            dtFinal = dtFinal + " 23:59:59"
        End If

        ' Rather than moving items back, the available list is rebuilt from the data source for
        ' the chosen period. The selected box is cleared afterwards, so the following vehicle load
        ' gets an empty municipality list.
        box_municipio.DataSource = RelFiltro.CarregaMunicipios(Convert.ToDateTime(dtInicio), Convert.ToDateTime(dtFinal), True)
        box_municipio.DataBind()
        box_municipio_selecionado.Items.Clear()
        box_unidadeMovel_selecionada.Items.Clear()

        box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios, Convert.ToDateTime(dtInicio), Convert.ToDateTime(dtFinal))
        box_unidadeMovel.DataBind()

    End Sub

    ''' <summary>
    ''' Same one-at-a-time move as the municipality insert. Vehicles do not trigger any reload,
    ''' because nothing else depends on them until the report runs.
    ''' </summary>
    Protected Sub bt_insere_unidade_Click(sender As Object, e As EventArgs)
        If box_unidadeMovel.SelectedItem IsNot Nothing Then
            For Each I As Integer In box_unidadeMovel.GetSelectedIndices
                Dim codigo As String = box_unidadeMovel.SelectedValue
                Dim valor As String = box_unidadeMovel.SelectedItem.ToString
                box_unidadeMovel_selecionada.Items.Add(New ListItem(valor, codigo))
                box_unidadeMovel.Items.Remove(box_unidadeMovel.SelectedItem)
            Next
        End If
    End Sub

    Protected Sub bt_remove_unidade_Click(sender As Object, e As EventArgs)
        If box_unidadeMovel_selecionada.SelectedItem IsNot Nothing Then
            Dim codigo As String = box_unidadeMovel_selecionada.SelectedValue
            Dim valor As String = box_unidadeMovel_selecionada.SelectedItem.ToString
            box_unidadeMovel.Items.Add(New ListItem(valor, codigo))
            box_unidadeMovel_selecionada.Items.Remove(box_unidadeMovel_selecionada.SelectedItem)
        End If

    End Sub

    Protected Sub bt_todas_unidade_Click(sender As Object, e As EventArgs)
        For Each Item As ListItem In box_unidadeMovel.Items
            box_unidadeMovel_selecionada.Items.Add(Item)
        Next
        box_unidadeMovel.Items.Clear()
    End Sub

    Protected Sub bt_nenhuma_unidade_Click(sender As Object, e As EventArgs)
        For Each Item As ListItem In box_unidadeMovel_selecionada.Items
            box_unidadeMovel.Items.Add(Item)
        Next
        box_unidadeMovel_selecionada.Items.Clear()
    End Sub

    ''' <summary>
    ''' First-load report for the default year period with nothing selected: the municipality count
    ''' passed is 0 and both code lists are empty.
    ''' </summary>
    Protected Sub RelatorioPadrao()
        tbGrid.Clear()
        lb_aviso.Visible = False

        Dim Mun As String = getMunicipios()
        Dim Veic As String = getVeiculos()
        tbGrid = Classes.Relatorio.EnvioVeiculos(box_municipio_selecionado.Items.Count, dd_unidadeMovel.SelectedValue.ToString, RelTp, DtInicioPadrao, DtFinalPadrao, Mun, Veic)
        GridRel.DataSource = tbGrid
        GridRel.DataBind()

        ' The last row is taken to be the total row and gets the "negrito" style.
        If GridRel.Rows.Count > 0 Then
            Dim row As GridViewRow = GridRel.Rows(GridRel.Rows.Count - 1)
            row.CssClass = "negrito"
        End If


        GridExcel.DataSource = tbGrid
        GridExcel.DataBind()
    End Sub

    Protected Sub bt_pesquisar_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dtInicio As String = tx_dtInicial.Text.ToString.Trim
        Dim dtFinal As String = tx_dtFinal.Text.ToString.Trim

        tx_dtInicial.CssClass = "form-control input-sm"
        tx_dtFinal.CssClass = "form-control input-sm"

        ' Both dates empty means the current year. Only one empty leaves that value as "", which
        ' the checks below report as missing. Both filled gives d plus " 0:0:0" and d plus "
        ' 23:59:59".
        If dtInicio = "" And dtFinal = "" Then
            Dim ano As String = String.Format("{0:yyyy}", DateTime.Now)
            dtInicio = "01/01/" + ano
            dtFinal = "31/12/" + ano + " 23:59:59"

        ElseIf dtInicio <> "" And dtFinal <> "" Then
            dtInicio = dtInicio + " 0:0:0"
            dtFinal = dtFinal + " 23:59:59"
        End If

        Dim RelTp As String = Request("RelTP").ToString

        If dtInicio = "" Or dtFinal = "" Then
            If dtInicio = "" Then
                lb_aviso.Text = "Preencha a Data inicial"
                lb_aviso.Visible = True
                tx_dtInicial.CssClass &= " alert-danger"
            Else
                lb_aviso.Text = "Preencha a Data Final"
                lb_aviso.Visible = True
                tx_dtFinal.CssClass &= " alert-danger"
            End If
        ElseIf Not IsDate(dtInicio) OrElse Not IsDate(dtFinal) Then
            lb_aviso.Text = "Data Inválida"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass &= " alert-danger"
            tx_dtFinal.CssClass &= " alert-danger"
        ElseIf Convert.ToDateTime(dtInicio) > Convert.ToDateTime(dtFinal) Then

            lb_aviso.Text = "Inconsistência na seleção das datas"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass &= " alert-danger"
            tx_dtFinal.CssClass &= " alert-danger"

        Else

            ' The period label shows the strings as built above, time suffixes included, with HTML
            ' entities for the accented text.
            lb_periodo.Text = "Per&iacute;odo de " & dtInicio.ToString & " &agrave; " &
                dtFinal.ToString & " - Gerado na data de " &
                 String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)

            tbGrid.Clear()
            lb_aviso.Visible = False

            Dim Mun As String = getMunicipios()
            Dim Veic As String = getVeiculos()
            tbGrid = Classes.Relatorio.EnvioVeiculos(box_municipio_selecionado.Items.Count, dd_unidadeMovel.SelectedValue.ToString, RelTp,
                                             Convert.ToDateTime(dtInicio), Convert.ToDateTime(dtFinal), Mun, Veic)
            GridRel.DataSource = tbGrid
            GridRel.DataBind()

            ' With fewer than 40 rows bound, the last row is bolded as the total. Otherwise it is
            ' bolded only when the grid is showing its final page, where the total row appears.
            If GridRel.Rows.Count > 0 Then
                If GridRel.Rows.Count < 40 Then
                    Dim row As GridViewRow = GridRel.Rows(GridRel.Rows.Count - 1)
                    row.CssClass = "negrito"
                ElseIf GridRel.PageIndex = GridRel.PageCount - 1 Then
                    Dim row As GridViewRow = GridRel.Rows(GridRel.Rows.Count - 1)
                    row.CssClass = "negrito"
                End If
            End If

            GridExcel.DataSource = tbGrid
            GridExcel.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Paging reruns the whole search with the new page index, so the dates and selections
    ''' currently on the form are applied again.
    ''' </summary>
    Protected Sub GridRel_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        GridRel.PageIndex = e.NewPageIndex
        bt_pesquisar_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Merges repeated values in the leading columns into one cell spanning several rows. Two
    ''' columns are merged when municipalities are selected, otherwise one.
    ''' </summary>
    Protected Sub GridRel_DataBound(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim ColunasMun As Integer
        If box_municipio_selecionado.Items.Count > 0 Then
            ColunasMun = 2
        Else
            ColunasMun = 1
        End If

        ' The screen grid and the export grid (GridExcel) both come here.
        Dim grade As GridView = CType(sender, GridView)
        ' The loop walks upward from the second-to-last row and compares each row with the one
        ' below it, so spans build up from the bottom. It does nothing with fewer than two rows.
        For RowCount As Integer = grade.Rows.Count - 2 To 0 Step -1
            Dim gridViewRow As GridViewRow = grade.Rows(RowCount)
            Dim gridViewRowPrevious As GridViewRow = grade.Rows(RowCount + 1)

            For ColCount As Integer = 0 To ColunasMun - 1
                ' The "z"-prefixed markers become display labels before the comparison below, so
                ' two adjacent subtotal cells both compare as empty.
                If gridViewRowPrevious.Cells(ColCount).Text = "zTOTAL" Then
                    gridViewRowPrevious.Cells(ColCount).Text = "TOTAL"
                End If

                If gridViewRowPrevious.Cells(ColCount).Text = "zSUBTOTAL" Then
                    gridViewRowPrevious.Cells(ColCount).Text = ""
                End If


                ' Example: column 0 holding A, A, A in rows 0 to 2. At row 1, the lower cell's
                ' span is below 2, so row 1 gets span 2 and row 2's cell is hidden. At row 0, row
                ' 1 has span 2, so row 0 gets span 3 and row 1's cell is hidden, leaving one cell
                ' covering three rows.
                If gridViewRow.Cells(ColCount).Text = gridViewRowPrevious.Cells(ColCount).Text Then
                    Dim linha As String = gridViewRow.RowIndex.ToString
                    If gridViewRow.ToString() <> "0" Then
                        If gridViewRowPrevious.Cells(ColCount).RowSpan < 2 Then
                            gridViewRow.Cells(ColCount).RowSpan = 2
                        Else
                            gridViewRow.Cells(ColCount).RowSpan = gridViewRowPrevious.Cells(ColCount).RowSpan + 1
                        End If
                        gridViewRowPrevious.Cells(ColCount).Visible = False
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Changing the vehicle type clears the selected vehicles and reloads the available ones.
    ''' Whichever date box is empty takes its year default, and the end date is widened to 23:59:59.
    ''' </summary>
    Protected Sub dd_unidadeMovel_SelectedIndexChanged(sender As Object, e As EventArgs)
        box_unidadeMovel_selecionada.Items.Clear()
        If tx_dtInicial.Text = "" And tx_dtFinal.Text = "" Then
            box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios, DtInicioPadrao, DtFinalPadrao)
        ElseIf tx_dtInicial.Text = "" Or tx_dtFinal.Text = "" Then
            If tx_dtInicial.Text = "" Then
                Dim dtFinal As DateTime = Convert.ToDateTime(tx_dtFinal.Text.ToString & " 23:59:59")
                box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios, DtInicioPadrao, dtFinal)
            Else
                ' Only the final date gets a time suffix here, so the start is read at midnight by
                ' default.
                Dim dtInicio As DateTime = Convert.ToDateTime(tx_dtInicial.Text.ToString)
                box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios, dtInicio, DtFinalPadrao)
            End If
        Else
            Dim dtInicio As DateTime = Convert.ToDateTime(tx_dtInicial.Text.ToString)
            Dim dtFinal As DateTime = Convert.ToDateTime(tx_dtFinal.Text.ToString & " 23:59:59")
            box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios, dtInicio, dtFinal)
        End If
        box_unidadeMovel.DataBind()
    End Sub

    ''' <summary>
    ''' Builds the municipality filter as a comma-separated list of quoted codes, for example codes
    ''' 10 and 25 give '10','25'. With nothing selected it returns String.Empty.
    ''' </summary>
    Public Function getMunicipios() As String
        Dim selecionados(box_municipio_selecionado.Items.Count - 1) As String
        Dim cods As String = String.Empty
        Dim qtdSel As Integer = box_municipio_selecionado.Items.Count

        If qtdSel > 0 Then
            For j As Integer = 0 To qtdSel - 1
                selecionados(j) = box_municipio_selecionado.Items(j).Value
                cods += "'" + box_municipio_selecionado.Items(j).Value + "',"
            Next
            ' Drops the trailing comma left by the loop.
            cods = cods.Remove(cods.Length - 1)
        End If

        Return cods
    End Function
    ''' <summary>
    ''' Same format as getMunicipios, built from the selected vehicles.
    ''' </summary>
    Public Function getVeiculos() As String
        Dim selecionados(box_unidadeMovel_selecionada.Items.Count - 1) As String
        Dim cods As String = String.Empty
        Dim qtdSel As Integer = box_unidadeMovel_selecionada.Items.Count

        If qtdSel > 0 Then
            For j As Integer = 0 To qtdSel - 1
                selecionados(j) = box_unidadeMovel_selecionada.Items(j).Value
                cods += "'" + box_unidadeMovel_selecionada.Items(j).Value + "',"
            Next
            cods = cods.Remove(cods.Length - 1)
        End If
        Return cods
    End Function
    ''' <summary>
    ''' Sends the hidden export grid as an HTML table with an Excel content type and ISO-8859-1
    ''' encoding, preceded by an issue timestamp and line breaks. GridExcel must already have been
    ''' bound by a search or by the first load.
    ''' </summary>
    Protected Sub btnExportExcel_Click(ByVal sender As Object, ByVal e As EventArgs)
        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
        HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename= relatorio.xls")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        GridExcel.Visible = True
        GridExcel.EnableViewState = False
        Dim sw As New System.IO.StringWriter()
        Dim hw As New System.Web.UI.HtmlTextWriter(sw)

        hw.InnerWriter.WriteLine("Emitido em : " & DateTime.Now.ToString())
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        ' Rendering a control outside the page's form works only because
        ' VerifyRenderingInServerForm is overridden below.
        GridExcel.RenderControl(hw)
        hw.InnerWriter.WriteLine("<br/>")

        hw.InnerWriter.WriteLine("<br/>")



        HttpContext.Current.Response.Write(sw.ToString())
        ' Response.End stops further page processing, so no normal page markup is appended to the
        ' file.
        HttpContext.Current.Response.End()
        GridExcel.Visible = False
    End Sub

    Public Overrides Sub VerifyRenderingInServerForm(control As Control)
        ' required to avoid the run time error "  
        ' Control 'GridView1' of type 'GridView' must be placed inside a form tag with runat=server."  
    End Sub


    ''' <summary>
    ''' Runs only when both dates are filled. Valid dates reset the error styles, re-enable search
    ''' and reload both filter lists. A FormatException marks both boxes and disables the search
    ''' button until the dates parse.
    ''' </summary>
    Protected Sub tx_Data_TextChanged(sender As Object, e As EventArgs)
        If tx_dtInicial.Text.ToString <> "" And tx_dtFinal.Text.ToString <> "" Then
            tx_dtInicial.CssClass = "form-control input-sm"
            tx_dtFinal.CssClass = "form-control input-sm"
            bt_pesquisar.Enabled = True
            lb_aviso.Visible = False
            Try

                Dim dtInicio As DateTime = Convert.ToDateTime(tx_dtInicial.Text.ToString & " 0:0:0")

                Dim dtFinal As DateTime = Convert.ToDateTime(tx_dtFinal.Text.ToString & " 23:59:59")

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
    ''' <summary>
    ''' Clears both selections before binding, so getMunicipios is empty when vehicles are loaded
    ''' and the vehicle list covers all municipalities for the new period.
    ''' </summary>
    Protected Sub CarregaBoxes(dtInicio As DateTime, dtFinal As DateTime)

        box_municipio_selecionado.Items.Clear()
        box_unidadeMovel_selecionada.Items.Clear()

        box_municipio.DataSource = RelFiltro.CarregaMunicipios(dtInicio, dtFinal, True)
        box_municipio.DataBind()

        box_unidadeMovel.DataSource = RelFiltro.CarregaVeiculos(dd_unidadeMovel.SelectedValue, getMunicipios, dtInicio, dtFinal)
        box_unidadeMovel.DataBind()
    End Sub
End Class
