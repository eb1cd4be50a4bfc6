Imports alrotix.Classes
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web


Public Class R9HistoricoIngresso : Inherits System.Web.UI.Page
    Dim tbGrid As DataTable = New DataTable
    Dim RelTp As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not IsPostBack Then
            CarregaBoxes()
            RelatorioPadrao()
            ' The label names today because the default query covers only the current day.
            lb_periodo.Text = "Período de 0h00min à 23h59min de " & String.Format("{0:dd/MM/yyyy}", Date.Today) & " - Gerado na data de " & String.Format("{0:dd/MM/yyyy HH:mm:ss}", Date.Now)
        End If
    End Sub

    Protected Sub RelatorioPadrao()
        tbGrid.Clear()
        lb_aviso.Visible = False

        'define as datas de inicio e fim
        Dim dtInicio As String
        Dim dtFinal As Date

        ' Start is today's midnight and end is the following midnight, so the whole day is
        ' covered.
        dtInicio = Today.ToString
        dtFinal = Today.AddDays(1)
        tbGrid = Classes.Relatorio.UsuarioLogs(dtInicio, dtFinal, "0")     ' carrega o grid do relatório

        GridRel.DataSource = tbGrid
        GridRel.DataBind()

        GridExcel.DataSource = tbGrid
        GridExcel.DataBind()

    End Sub

    Protected Sub bt_pesquisar_Click(sender As Object, e As EventArgs)

        Dim dtInicio As String = tx_dtInicial.Text.ToString.Trim
        ' The end copies the start text, so a typed search spans exactly one calendar day.
        Dim dtFinal As String = dtInicio

        tx_dtInicial.CssClass = "form-control input-sm"

        If dtInicio.Length < 1 Then
            dtInicio = Today.ToString
        Else
            ' The range starts at midnight, so entries stamped exactly 0:00:00 fall
            ' inside it.
            dtInicio = dtInicio & " " & "00:00:00"
        End If

        If dtFinal.Length < 1 Then
            ' With a blank field the end becomes the next midnight, matching the default report.
            dtFinal = Today.AddDays(1).ToString
        Else
            dtFinal = dtFinal & " " & "23:59:59"
        End If


        If dtInicio = "" Or dtFinal = "" Then
            If dtInicio = "" Then
                lb_aviso.Text = "Preencha a Data inicial"
                lb_aviso.Visible = True
                tx_dtInicial.CssClass += " alert-danger"
            Else
                lb_aviso.Text = "Preencha a Data Final"
                lb_aviso.Visible = True
            End If
            Exit Sub
        ElseIf Not IsDate(dtInicio) Or Not IsDate(dtFinal) Then
            lb_aviso.Text = "Data Inválida"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            Exit Sub
        ElseIf Convert.ToDateTime(dtInicio) > Convert.ToDateTime(dtFinal) Then
            lb_aviso.Text = "Inconsistência na seleção das datas"
            lb_aviso.Visible = True
            tx_dtInicial.CssClass += " alert-danger"
            Exit Sub
        End If
        ' The date part of dtInicio is shown as "dd/MM/yyyy", whatever the
        ' length of the typed date.
        lb_periodo.Text = "Período de 0h00min à 23h59min de " &
            String.Format("{0:dd/MM/yyyy}", Convert.ToDateTime(dtInicio)) &
            " - Gerado na data de " &
            String.Format("{0:dd/MM/yyyy HH:mm:ss}", Date.Now)

        tbGrid.Clear()
        lb_aviso.Visible = False

        tbGrid = Classes.Relatorio.UsuarioLogs(Convert.ToDateTime(dtInicio), Convert.ToDateTime(dtFinal), dd_perfil.SelectedValue)     ' carrega o grid do relatório

        GridRel.DataSource = tbGrid
        GridRel.DataBind()
        If GridRel.Rows.Count > 0 Then
            Dim ultimaLinha As Integer
            If GridRel.Rows.Count < 20 Then
                ultimaLinha = GridRel.Rows.Count - 1
            ElseIf GridRel.PageIndex = GridRel.PageCount - 1 Then
                ultimaLinha = GridRel.Rows.Count - 1
            End If

        End If
        GridExcel.DataSource = tbGrid
        GridExcel.DataBind()

    End Sub

    ''' <summary>
    ''' The page index is set first; the search then re-reads the date box and profile to rebind
    ''' that page.
    ''' </summary>
    Protected Sub GridRel_PageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        GridRel.PageIndex = e.NewPageIndex
        bt_pesquisar_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Replaces the header text of the first five columns, so the grid needs at least five columns
    ''' or Cells(4) throws.
    ''' </summary>
    Protected Sub GridRel_DataBound(sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.Header Then
            e.Row.Cells(0).Text = "Nome"
            e.Row.Cells(1).Text = "Entrada"
            e.Row.Cells(2).Text = "Saída"
            e.Row.Cells(3).Text = "Categoria"
            e.Row.Cells(4).Text = "Login"
        End If
    End Sub


    Protected Sub btnExportExcel_Click(sender As Object, e As EventArgs)

        ' The page output is swapped for an HTML table with an Excel content type and attachment
        ' header.
        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"
        HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename= relatorio.xls")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        ' An invisible control renders nothing, so the grid is made visible before rendering.
        GridExcel.Visible = True
        GridExcel.EnableViewState = False

        Dim objStringWriter As New IO.StringWriter()
        Dim objHtmlTextWriter As New HtmlTextWriter(objStringWriter)

        objHtmlTextWriter.InnerWriter.WriteLine("Emitido em : " & Date.Now.ToString)
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        ' The grid's markup goes into the string writer between the timestamp line and the spacer
        ' lines.
        GridExcel.RenderControl(objHtmlTextWriter)
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")
        objHtmlTextWriter.InnerWriter.WriteLine("<br/>")


        HttpContext.Current.Response.Write(objStringWriter.ToString())
        ' Ending the response stops further page output from reaching the download.
        HttpContext.Current.Response.End()
        GridExcel.Visible = False
    End Sub

    ''' <summary>
    ''' Kept empty so rendering GridExcel by hand does not trigger the server form check.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)

    End Sub

    Protected Sub tx_Data_TextChanged(sender As Object, e As EventArgs)

        ' Runs only with a date filled; the parsed values only check that the text is a date,
        ' since the profile list does not depend on it.
        If tx_dtInicial.Text.ToString <> "" Then
            tx_dtInicial.CssClass = "form-control input-sm"

            bt_pesquisar.Enabled = True
            lb_aviso.Visible = False
            Try
                Dim dataini As Date
                Dim datafin As Date

                dataini = Convert.ToDateTime(tx_dtInicial.Text.ToString & " " & "0:0:0")
                datafin = Convert.ToDateTime(tx_dtInicial.Text.ToString & " " & "23:59:59")
                ' The chosen profile is saved and restored around the reload, and must still be
                ' among the reloaded items because SelectedValue rejects a value not in the list.
                Dim perfilAtual As String = dd_perfil.SelectedValue
                CarregaBoxes()
                dd_perfil.SelectedValue = perfilAtual

            Catch ex As FormatException
                ' A date that does not parse disables the search button until a later change
                ' parses.
                lb_aviso.Text = "Data Inválida"
                tx_dtInicial.CssClass += " alert-danger"
                lb_aviso.Visible = True
                bt_pesquisar.Enabled = False
            End Try

        End If
    End Sub

    Protected Sub CarregaBoxes()

        dd_perfil.DataSource = RelFiltro.CarregaPerfilOperadores()
        dd_perfil.DataBind()

        Dim liTodos As ListItem = New ListItem("TODOS", 0)
        liTodos.Selected = True
        dd_perfil.Items.Add(liTodos)
        dd_perfil.SelectedValue = 0
    End Sub

End Class
