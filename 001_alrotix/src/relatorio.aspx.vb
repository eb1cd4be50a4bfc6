' Builds a monitoring report for a date range held in session, filling five grids from stored
' procedures that all take the same start and end dates. Page_Load runs on every request: it
' converts the session dates, binds each grid, styles its last row and builds a header naming the
' municipality and state from configuration lookups. The export button reuses those freshly bound
' grids and the same header, streaming them as an HTML attachment labelled as a spreadsheet. Every
' database call opens its own connection, tied to its reader's lifetime.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Configuration
Imports System.Data
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web
Imports System.Text
Imports System

Public Class relatorio
    Inherits System.Web.UI.Page
    Private rdr As SqlDataReader
    Private tbl As DataTable
    ''' <summary>
    ''' Holds the dates in their session dd/MM/yyyy form for the header text. cabecalhoStr reads
    ''' them, so it must run after Page_Load has set them.
    ''' </summary>
    Public inicial As String
    Public final As String


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)


        ' If either session key is absent, ToString throws, so the page cannot load without both
        ' dates stored.
        Dim dataInicial As String = Session("sDataInicial").ToString()
        Dim datafinal As String = Session("sDataFinal").ToString()

        inicial = dataInicial
        final = datafinal

        ' ParseExact requires a two-digit day, a two-digit month and a four-digit year separated
        ' by slashes, and throws FormatException otherwise. The result is rewritten as yyyy-MM-dd,
        ' which is the text passed to each procedure.
        dataInicial = DateTime.ParseExact(dataInicial, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        datafinal = DateTime.ParseExact(datafinal, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

        Dim linhas As Integer

        ' There is no IsPostBack check, so the grids are rebound on every request, including the
        ' export postback. That is the data btnExportar_Click renders.
        GridViewRecurso.DataSource = procedureFiltro("dbo.sp_recurso", dataInicial, datafinal)
        GridViewRecurso.DataBind()

        ' An empty result reaches the grid as Nothing and leaves zero rows, so this guard skips
        ' styling. Otherwise the last rendered row gets the negrito class.
        If GridViewRecurso.Rows.Count > 0 Then
            linhas = GridViewRecurso.Rows.Count - 1
            GridViewRecurso.Rows(linhas).CssClass = "negrito"
        End If
        linhas = 0

        GridViewFaixa.DataSource = procedureFiltro("dbo.sp_faixaetaria", dataInicial, datafinal)
        GridViewFaixa.DataBind()
        If GridViewFaixa.Rows.Count > 0 Then
            linhas = GridViewFaixa.Rows.Count - 1
            GridViewFaixa.Rows(linhas).CssClass = "negrito"
        End If
        linhas = 0

        GridViewSexo.DataSource = procedureFiltro("dbo.sp_sexo", dataInicial, datafinal)
        GridViewSexo.DataBind()
        If GridViewSexo.Rows.Count > 0 Then
            linhas = GridViewSexo.Rows.Count - 1
            GridViewSexo.Rows(linhas).CssClass = "negrito"
        End If
        linhas = 0

        GridViewMotivo.DataSource = procedureFiltro("dbo.sp_motivo", dataInicial, datafinal)
        GridViewMotivo.DataBind()
        If GridViewMotivo.Rows.Count > 0 Then
            linhas = GridViewMotivo.Rows.Count - 1
            GridViewMotivo.Rows(linhas).CssClass = "negrito"
        End If
        linhas = 0

        GridViewPerfil.DataSource = procedureFiltro("dbo.sp_perfil", dataInicial, datafinal)
        GridViewPerfil.DataBind()

        If GridViewPerfil.Rows.Count > 0 Then
            linhas = GridViewPerfil.Rows.Count - 1
            GridViewPerfil.Rows(linhas).CssClass = "negrito"
        End If
        linhas = 0

        LiteralCabecalho.Text = cabecalhoStr()
        labelnow.Text = "Emitido em : " + DateTime.Now.ToString()

    End Sub

    ''' <summary>
    ''' Stores the result in the page's tbl field and returns Nothing in place of an empty table.
    ''' </summary>
    Private Function procedureFiltro(ByVal nomeProcedure As String, ByVal dataInicial As String, ByVal datafinal As String) As DataTable
        tbl = executeProcedure(nomeProcedure, dataInicial, datafinal)
        If tbl.Rows.Count > 0 Then
            procedureFiltro = tbl
        Else
            procedureFiltro = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the procedure's result as a new DataTable, which is empty rather than Nothing when
    ''' no rows come back. The local tbl hides the page field of the same name.
    ''' </summary>
    Protected Function executeProcedure(ByVal strprocedure As String, ByVal dataInicial As String, ByVal datafinal As String) As DataTable

        Dim tbl As New DataTable

        Dim ConString As String

        ConString = ConfigurationManager.ConnectionStrings("SQLConnectionString").ToString()
        Dim conn As SqlConnection

        conn = New SqlConnection(ConString)

        Dim command As New SqlCommand(strprocedure, conn)
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Add(New SqlParameter("@datainicial", dataInicial))
        command.Parameters.Add(New SqlParameter("@datafinal", datafinal))

        conn.Open()
        ' CloseConnection ties the connection to the reader. Closing the reader, as the empty
        ' branch does, therefore also closes the connection opened above.
        Dim rdr As SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)

        If rdr.HasRows Then
            tbl.Load(rdr)
            Return tbl
        Else
            rdr.Close()
            Return tbl
        End If

    End Function

    ''' <summary>
    ''' A blank or whitespace-only MunicipioID or EstadoID falls back to "0", and a code with no
    ''' match yields an empty name in the header. A missing key makes ToString throw, and a
    ''' non-blank value is used untrimmed.
    ''' </summary>
    Protected Function cabecalhoStr() As String
        Dim iCodMunicipio As String = String.Empty
        Dim iCodUf As String = String.Empty

        If ConfigurationManager.AppSettings("MunicipioID").ToString().Trim() <> String.Empty Then
            iCodMunicipio = ConfigurationManager.AppSettings("MunicipioID").ToString()
        Else
            iCodMunicipio = "0"
        End If

        If ConfigurationManager.AppSettings("EstadoID").ToString().Trim() <> String.Empty Then
            iCodUf = ConfigurationManager.AppSettings("EstadoID").ToString()
        Else
            iCodUf = "0"
        End If

        Return "  RELATÓRIO DE MONITORAMENTO DE OCORRÊNCIA - " + inicial + " à " + final + " - " + recuperaMunicipio(iCodMunicipio) + " - " + recuperaUF(iCodUf)
    End Function

    ''' <summary>
    ''' Page_Load has already rebound the grids in this request, so rendering them here writes
    ''' current data. The cleared response receives the timestamp, the header and then the five
    ''' grids, in the page's order, separated by blank lines.
    ''' </summary>
    Protected Sub btnExportar_Click(ByVal sender As Object, ByVal e As EventArgs)
        Current.Response.Clear()
        Current.Response.ContentType = "application/vnd.ms-excel"
        Current.Response.AddHeader("content-disposition", "attachment;filename= relatorio.xls")
        Response.ContentEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        GridViewRecurso.EnableViewState = False
        GridViewSexo.EnableViewState = False
        GridViewMotivo.EnableViewState = False
        GridViewPerfil.EnableViewState = False
        GridViewFaixa.EnableViewState = False

        Dim tw As New StringWriter
        Dim hw As New HtmlTextWriter(tw)

        hw.InnerWriter.WriteLine("Emitido em : " + DateTime.Now.ToString())
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        hw.InnerWriter.WriteLine(cabecalhoStr())
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        GridViewRecurso.RenderControl(hw)
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        GridViewFaixa.RenderControl(hw)
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        GridViewSexo.RenderControl(hw)
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        GridViewMotivo.RenderControl(hw)
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        GridViewPerfil.RenderControl(hw)
        hw.InnerWriter.WriteLine("<br/>")
        hw.InnerWriter.WriteLine("<br/>")

        Current.Response.Write(tw.ToString())
        ' End stops the page from rendering its normal markup after the exported content.
        Current.Response.End()
    End Sub

    ''' <summary>
    ''' Left empty so that calling RenderControl on grids outside the page's form does not raise the
    ''' server-form check exception.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

    ''' <summary>
    ''' Returns the name from the first active row whose code matches, or an empty string when none
    ''' does.
    ''' </summary>
    Protected Function recuperaMunicipio(ByVal idmunicipio As String) As String

        Dim ConString As String
        ConString = ConfigurationManager.ConnectionStrings("SQLConnectionString").ToString()
        Dim conn As SqlConnection
        conn = New SqlConnection(ConString)

        Dim sqlSelect As String = " SELECT Municipio FROM TBS_Municipios_IBGE WHERE RegAtivo = 1 " & _
                                             " AND Cod_Municipio = @municipio  "

        Dim command As New SqlCommand(sqlSelect, conn)
        command.CommandType = CommandType.Text
        command.Parameters.Add(New SqlParameter("@municipio", idmunicipio))

        conn.Open()

        Dim rdr As SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        Dim str As String = String.Empty

        If rdr.HasRows Then
            rdr.Read()
            str = rdr.Item(0).ToString()
        End If

        rdr.Close()
        Return str


    End Function

    ''' <summary>
    ''' Returns the state abbreviation from the first row matching the code, or an empty string when
    ''' none matches.
    ''' </summary>
    Protected Function recuperaUF(ByVal idUF As String) As String

        Dim ConString As String
        ConString = ConfigurationManager.ConnectionStrings("SQLConnectionString").ToString()
        Dim conn As SqlConnection
        conn = New SqlConnection(ConString)

        Dim sqlSelect As String = " SELECT sg_uf FROM TB_UF WHERE co_uf_ibge = @UF "

        Dim command As New SqlCommand(sqlSelect, conn)
        command.CommandType = CommandType.Text
        command.Parameters.Add(New SqlParameter("@uf", idUF))

        conn.Open()

        Dim rdr As SqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
        Dim str As String = String.Empty

        If rdr.HasRows Then
            rdr.Read()
            str = rdr.Item(0).ToString()
        End If

        rdr.Close()
        Return str
    End Function

    Protected Sub Button1_Click(sender As Object, e As EventArgs)

        Response.Redirect("~/login.aspx")
    End Sub


End Class
