' A report page that counts calls received, by type, over a date range, optionally limited to a
' chosen set of municipalities. On first load it shows a default report for the current year;
' afterwards the search button validates the dates, builds a quoted municipality list from the
' right-hand list box and binds the result to both an on-screen grid and a hidden grid used for
' Excel export. The two list boxes act as a move-between pair: the left holds available
' municipalities and the right holds chosen ones. Changing either date reloads the available list
' for that range and empties the chosen one.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports alrotix.Classes
Imports System.Web



Public Class R2ChamadasTipo
  Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The available list is bound only on the first request; on postbacks both list boxes keep
        ' their items, including moves made by the buttons below.
        If IsPostBack = False Then
            box_municipio.DataSource = RelFiltro.CarregaMunicipios
            box_municipio.DataBind()

            RelatorioPadrao()
        End If

    End Sub

    Protected Sub bt_insere_municipio_Click(sender As Object, e As EventArgs)
        If (box_municipio.SelectedItem IsNot Nothing) Then
            ' GetSelectedIndices is read once, so the loop runs once per selected item. Each pass
            ' moves the lowest-index item still selected, because SelectedItem and SelectedValue
            ' always return the first selected entry and that entry is then removed.
            For Each chosenIndx As Integer In box_municipio.GetSelectedIndices
                Dim valor As String = box_municipio.SelectedValue
                Dim nome As String = box_municipio.SelectedItem.ToString
                box_municipio_selecionado.Items.Add(New ListItem(nome, valor))
                box_municipio.Items.Remove(box_municipio.SelectedItem)

            Next

        End If
    End Sub

    Protected Sub bt_remove_municipio_Click(sender As Object, e As EventArgs)
        If (box_municipio_selecionado.SelectedItem IsNot Nothing) Then
            Dim valor As String = box_municipio_selecionado.SelectedValue
            Dim nome As String = box_municipio_selecionado.SelectedItem.ToString

            box_municipio.Items.Add(New ListItem(nome, valor))
            box_municipio_selecionado.Items.Remove(box_municipio_selecionado.SelectedItem)
        End If
    End Sub

    Protected Sub bt_todos_municipio_Click(sender As Object, e As EventArgs)
        ' The same ListItem objects are added to the chosen list while the loop walks the
        ' available list, which is cleared only after the loop ends.
        For Each item As ListItem In box_municipio.Items
            box_municipio_selecionado.Items.Add(item)
        Next
        box_municipio.Items.Clear()
    End Sub

    Protected Sub bt_nenhum_municipio_Click(sender As Object, e As EventArgs)
        ' Rebinding from the full municipality list restores every entry, including ones moved
        ' across, before the chosen list is emptied.
        box_municipio.DataSource = RelFiltro.CarregaMunicipios
        box_municipio.DataBind()
        box_municipio_selecionado.Items.Clear()
    End Sub

    Protected Sub bt_pesquisar_Click(sender As Object, e As EventArgs)
        Dim dtInicio As String = tx_dtInicial.Text.ToString.Trim
        Dim dtFinal As String = tx_dtFinal.Text.ToString.Trim
        ' Only when both dates are blank does the search default to the whole current year, as
        ' day/month/year strings. If just one date is blank, it goes on to ValidaData, which
        ' rejects it.
        If (dtInicio = "" AndAlso dtFinal = "") Then
            Dim ano As String = String.Format("{0:yyyy}", DateTime.Now)
            dtInicio = "01/01/" + ano
            dtFinal = "31/12/" + ano
        End If
        Dim flagDataOk As Boolean = ValidaData(dtInicio, dtFinal)

        If (flagDataOk) Then


            ' The time suffixes widen the range to whole days: the start becomes midnight and the
            ' end becomes the last second of the final day.
            dtInicio = dtInicio + " 0:0:0"
            dtFinal = dtFinal + " 23:59:59"

            lb_aviso.Visible = False
            Dim tipoRel As Integer = Convert.ToInt32(DropDownListTipo.SelectedValue)
            getTituloRel(tipoRel)
            Dim listaMunicipios As String
            listaMunicipios = getMunicipios()
            GridRel.DataSource = Classes.Relatorio.ChamadosRecebidosPorTipo(box_municipio_selecionado.Items.Count, tipoRel, Convert.ToDateTime(dtInicio), Convert.ToDateTime(dtFinal), listaMunicipios)
            GridRel.DataBind()
            GridExcel.DataSource = GridRel.DataSource
            GridExcel.DataBind()


            ' The last bound row is styled bold on the assumption that it holds the total. With
            ' fewer than 40 rows, for example 12, row index 11 is bolded. With 40 or more, it is
            ' bolded only when the grid shows its last page.
            If (GridRel.Rows.Count > 1) Then
                If GridRel.Rows.Count < 40 Then
                    Dim ultimaLinha As Integer = GridRel.Rows.Count - 1
                    GridRel.Rows(ultimaLinha).CssClass = "negrito"

                Else
                    If GridRel.PageIndex = GridRel.PageCount - 1 Then
                        Dim ultimaLinha As Integer = GridRel.Rows.Count - 1
                        GridRel.Rows(ultimaLinha).CssClass = "negrito"

                    End If
                End If
            End If


        Else
            ' The button stays disabled until tx_Data_TextChanged turns it back on after a date
            ' edit.
            bt_pesquisar.Enabled = False

        End If

    End Sub


    Function getMunicipios() As String

        Dim arrMun(box_municipio_selecionado.Items.Count - 1) As String
        Dim listaMun As String = String.Empty
        Dim qtMun As Integer = box_municipio_selecionado.Items.Count
        If qtMun > 0 Then
            For i As Integer = 0 To qtMun - 1
                arrMun(i) = box_municipio_selecionado.Items(i).Value
                ' Each value is wrapped in single quotes with inner quotes doubled, then joined by
                ' commas. For example, values A and O'B give 'A','O''B'. The trailing comma is
                ' removed below. No selection returns an empty string.
                listaMun += "'" & box_municipio_selecionado.Items(i).Value.Replace("'", "''") & "',"
            Next
            listaMun = listaMun.Remove(listaMun.Length - 1)
        End If
        Return listaMun
    End Function

    Sub getTituloRel(tipoRel As Integer)
        Dim dtInicio As String = tx_dtInicial.Text.ToString.Trim
        Dim dtFinal As String = tx_dtFinal.Text.ToString.Trim
        ' The same current-year default as bt_pesquisar_Click is repeated here, so the period
        ' label matches the range actually searched.
        If (dtInicio = "" AndAlso dtFinal = "") Then
            Dim ano As String = String.Format("{0:yyyy}", DateTime.Now)
            dtInicio = "01/01/" + ano
            dtFinal = "31/12/" + ano
        End If
        Dim titulo As String = "Relatório de Chamadas Recebidas pela Central de Regulação das Urgências "
        lb_periodo.Text = "Período de " + dtInicio + " à " + dtFinal + " - Gerado na data de " + String.Format("{0:dd/MM/yyyy HH:mm:ss}", DateTime.Now)
        ' Types 1 to 4 get a named suffix. Any other value, including the 5 passed by
        ' RelatorioPadrao, falls to "Outros".
        If tipoRel = 1 Then
            titulo = titulo + " - TODAS "
        ElseIf tipoRel = 2 Then
            titulo = titulo + " por Atendimento com Envio de Unidade Móvel "
        ElseIf tipoRel = 3 Then
            titulo = titulo + " por Atendimento com Orientação Médica "
        ElseIf tipoRel = 4 Then
            titulo = titulo + " - Trote "
        Else
            titulo = titulo + " - Outros "

        End If

        LiteralCaptionRel.Text = titulo
    End Sub

    Protected Sub btnExportExcel_Click(sender As Object, e As EventArgs)
        ' The response is replaced by the hidden GridExcel rendered as HTML, sent with an Excel
        ' content type and ISO-8859-1 encoding as an attachment. The grid is made visible only so
        ' that RenderControl writes it.
        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
        HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename= relatorio.xls")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        GridExcel.Visible = True
        GridExcel.EnableViewState = False
        Dim sw As New StringWriter
        Dim hw As New HtmlTextWriter(sw)
        hw.InnerWriter.WriteLine("Emitido em : " + DateTime.Now.ToString)
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        ' Rendering a grid outside the page's form works only because VerifyRenderingInServerForm
        ' below is overridden to do nothing.
        GridExcel.RenderControl(hw)
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")
        HttpContext.Current.Response.Write(sw.ToString())
        HttpContext.Current.Response.End()
        GridExcel.Visible = False
    End Sub

    ''' <summary>
    ''' The empty body skips the base check that a control sits inside a server form, which
    ''' RenderControl in the export would otherwise fail.
    ''' </summary>
    Public Overloads Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

    Protected Sub OnPaging(sender As Object, e As GridViewPageEventArgs)
        GridRel.PageIndex = e.NewPageIndex
        ' The grid's data source is not kept across postbacks, so after the page index changes the
        ' full search runs again to rebind the new page, using the current dates and filters.
        bt_pesquisar_Click(sender, e)

    End Sub

    Protected Sub RelatorioPadrao()
        Dim ano As String = String.Format("{0:yyyy}", DateTime.Now)
        Dim listaMunicipios As String = getMunicipios()
        getTituloRel(5)
        ' On first load the chosen list is empty, so the count is 0 and the municipality string is
        ' empty. Type 5 is requested for the whole current year.
        GridRel.DataSource = Classes.Relatorio.ChamadosRecebidosPorTipo(box_municipio_selecionado.Items.Count, 5, DateTime.Parse("01/01/" + ano), DateTime.Parse("31/12/" + ano + " 23:59:59"), listaMunicipios)


        GridRel.DataBind()
        GridExcel.DataSource = GridRel.DataSource
        GridExcel.DataBind()

        If (GridRel.Rows.Count > 1) Then
            If GridRel.Rows.Count < 40 Then
                Dim ultimaLinha As Integer = GridRel.Rows.Count - 1
                GridRel.Rows(ultimaLinha).CssClass = "negrito"

            Else
                If GridRel.PageIndex = GridRel.PageCount - 1 Then
                    Dim ultimaLinha As Integer = GridRel.Rows.Count - 1
                    GridRel.Rows(ultimaLinha).CssClass = "negrito"

                End If
            End If
        End If
    End Sub

    Protected Sub GridRel_RowDataBound(sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The data uses the marker zTOTAL for the total row, and the label is swapped for
            ' TOTAL in whichever of the first two cells holds it.
            If e.Row.Cells(1).Text = "zTOTAL" Then e.Row.Cells(1).Text = "TOTAL"
            If e.Row.Cells(0).Text = "zTOTAL" Then e.Row.Cells(0).Text = "TOTAL"
        End If

    End Sub


    Protected Sub GridRel_DataBound(sender As Object, e As EventArgs)
        Dim qtCabecalhos As Integer

        ' Cells are merged in the first column only when municipalities are chosen. With none
        ' chosen, qtCabecalhos is 0 and the inner loop does nothing.
        If box_municipio_selecionado.Items.Count > 0 Then
            qtCabecalhos = 1
        Else
            qtCabecalhos = 0
        End If

        ' Start at the bottom row and go up to the top.
        For r = (GridRel.Rows.Count - 2) To 0 Step -1
            Dim row As GridViewRow = GridRel.Rows(r)
            Dim previousRow As GridViewRow = GridRel.Rows(r + 1)

            For i = 0 To qtCabecalhos - 1
                If row.Cells(i).Text = previousRow.Cells(i).Text Then
                    Dim nada As String = row.RowIndex.ToString
                    If row.ToString <> "0" Then
                        If previousRow.Cells(i).RowSpan < 2 Then
                            row.Cells(i).RowSpan = 2
                        Else
                            row.Cells(i).RowSpan = previousRow.Cells(i).RowSpan + 1
                        End If

                        previousRow.Cells(i).Visible = False
                    End If

                End If
            Next
        Next
    End Sub

    Protected Sub tx_Data_TextChanged(sender As Object, e As EventArgs)
        ' Any date change empties the chosen municipalities and resets styles, the warning and the
        ' search button before the new range is checked.
        box_municipio_selecionado.Items.Clear()
        tx_dtInicial.CssClass = "form-control input-sm"
        tx_dtFinal.CssClass = "form-control input-sm"
        bt_pesquisar.Enabled = True
        lb_aviso.Visible = False

        ' The available list is reloaded only when both boxes are filled. A date that cannot be
        ' converted raises FormatException, which flags both boxes and disables searching.
        If tx_dtInicial.Text.ToString <> "" AndAlso tx_dtFinal.Text.ToString <> "" Then
            Dim dtInicio As DateTime
            Dim dtFinal As DateTime
            Try
                dtInicio = Convert.ToDateTime(tx_dtInicial.Text.ToString + " 0:0:0")
                dtFinal = Convert.ToDateTime(tx_dtFinal.Text.ToString + " 23:59:59")
                CarregaBox(dtInicio, dtFinal)

            Catch ex As FormatException
                lb_aviso.Text = "Data Inválida"
                tx_dtInicial.CssClass += " alert-danger"
                tx_dtFinal.CssClass += " alert-danger"
                lb_aviso.Visible = True
                bt_pesquisar.Enabled = False
            End Try

        End If
    End Sub

    Protected Sub CarregaBox(dtInicio As DateTime, dtFinal As DateTime)
        box_municipio_selecionado.Items.Clear()
        ' The available list is refilled for the given range, so municipalities chosen earlier are
        ' cleared rather than kept across ranges.
        box_municipio.DataSource = RelFiltro.CarregaMunicipios(dtInicio, dtFinal, False)
        box_municipio.DataBind()
    End Sub

    Protected Function ValidaData(dtInicial As String, dtFinal As String) As Boolean
        Dim dIni As DateTime, dFim As DateTime
        tx_dtInicial.CssClass = "form-control input-sm"
        tx_dtFinal.CssClass = "form-control input-sm"

        ' Checks run in order: a missing value first, with the start date reported ahead of the
        ' end date, then parse failure, then a start later than the end. Equal dates pass, since
        ' only a positive Compare result is rejected.
        If dtInicial = "" OrElse dtFinal = "" Then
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
        ElseIf Not DateTime.TryParse(dtInicial, dIni) OrElse Not DateTime.TryParse(dtFinal, dFim) Then
            lb_aviso.Text = "Data Inválida"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            tx_dtFinal.CssClass += " alert-danger"
            Return False
        ElseIf DateTime.Compare(dIni, dFim) > 0 Then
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
