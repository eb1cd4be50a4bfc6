Imports System.Data.OleDb
Imports System.Configuration.ConfigurationSettings
Imports System.Web.UI.WebControls

''' <summary>
''' Report page for one occurrence, identified by the OcorrenciaID query-string value. All content
''' is filled in Page_Load from a chain of queries that share one connection, one adapter and one
''' DataSet.
''' </summary>
Public Class RelatGeral_Ocorrencia
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These fields are matched by ID to server controls declared in the .aspx markup. Renaming one
    ''' needs the same change to the control's ID there.
    ''' </summary>
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' Label1 receives the occurrence number, Label2 the formatted DtHr, Label3 the encoded
    ''' nickname, Label4 the victim count and Label6 the risk classification. All of them are set
    ''' only inside the first-request branch of Page_Load.
    ''' </summary>
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents Label10 As System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The requester labels are filled from the first Solicitante row of the occurrence. The phone
    ''' area code and the number go into separate labels, and each is HTML-encoded on its own.
    ''' </summary>
    Protected WithEvents lblSolicitanteNM As System.Web.UI.WebControls.Label
    Protected WithEvents lblTelDDD As System.Web.UI.WebControls.Label
    Protected WithEvents lblTel As System.Web.UI.WebControls.Label
    Protected WithEvents lblRelSolicVitima As System.Web.UI.WebControls.Label
    Protected WithEvents lblCadastr As System.Web.UI.WebControls.Label
    Protected WithEvents lblProgramaSaude As System.Web.UI.WebControls.Label
    Protected WithEvents lblTpLigacao As System.Web.UI.WebControls.Label
    Protected WithEvents lblEstEmocional As System.Web.UI.WebControls.Label
    Protected WithEvents lblOrigem As System.Web.UI.WebControls.Label
    Protected WithEvents lblQueixa1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblQueixa As System.Web.UI.WebControls.Label
    Protected WithEvents lblApelido1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblApelido As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Call type, origin, occurrence type and reason each show the description found by a lookup
    ''' query on the id stored in the occurrence row. They do not show the id itself.
    ''' </summary>
    Protected WithEvents lblTpOcorrencia As System.Web.UI.WebControls.Label
    Protected WithEvents lblMotOcorrencia As System.Web.UI.WebControls.Label
    Protected WithEvents lblDtHr As System.Web.UI.WebControls.Label
    Protected WithEvents lblOcorrenciaFinalDT As System.Web.UI.WebControls.Label
    Protected WithEvents lblTitulo3 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' These labels together print the occurrence address in two lines, such as 'Rua Flores, 12'
    ''' and 'Centro - Cidade - SP'. The ', ' and ' - ' separators are attached to the street,
    ''' district and municipality labels only when those values are present.
    ''' </summary>
    Protected WithEvents lblTpLogrO As System.Web.UI.WebControls.Label
    Protected WithEvents lblLogrO As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumeroO As System.Web.UI.WebControls.Label
    Protected WithEvents lblBairroO As System.Web.UI.WebControls.Label
    Protected WithEvents lblMunicipioO As System.Web.UI.WebControls.Label
    Protected WithEvents lblEstadoO As System.Web.UI.WebControls.Label
    Protected WithEvents lblCEPO As System.Web.UI.WebControls.Label
    Protected WithEvents lblRefO As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' tblApoio receives the support-request rows, tblEndSol the requester address, and TB1 one
    ''' block of rows per victim. Rows are added to them only in code, so their contents exist only
    ''' for the request that built them.
    ''' </summary>
    Protected WithEvents tblApoio As System.Web.UI.WebControls.Table
    Protected WithEvents tblEndSol As System.Web.UI.WebControls.Table
    Protected WithEvents TB1 As System.Web.UI.WebControls.Table
    Protected WithEvents TB_CENA As System.Web.UI.WebControls.Table
    ''' <summary>
    ''' Read from the appSettings key DSN when the page object is created. A missing key leaves the
    ''' connection without a connection string, and the first Fill fails.
    ''' </summary>
    Dim strConnectionString As String = AppSettings("DSN")
    ''' <summary>
    ''' A new page object, and with it a new connection object, is created for each request. Every
    ''' query in Page_Load goes through this single connection, assigned to the adapter's
    ''' SelectCommand just before each Fill.
    ''' </summary>
    Dim objConn As OleDbConnection = New OleDbConnection(strConnectionString)
    ''' <summary>
    ''' Holds the text of the query about to run. Each section overwrites it before setting
    ''' SelectCommand.CommandText, so its value at any moment is only the most recent query.
    ''' </summary>
    Dim strSQL As String
    ''' <summary>
    ''' One DataSet serves every query on the page. Fill creates the named table on first use and
    ''' afterwards appends rows to it, so each section calls Clear on its table once it has read it.
    ''' Without that Clear, a second Fill into the same name would keep the earlier rows, Rows(0)
    ''' would still read the old result, and counts would include both queries.
    ''' </summary>
    Dim ds As DataSet = New DataSet("MyDataSet")
    ''' <summary>
    ''' Built while strSQL is still Nothing. Every query sets SelectCommand.CommandText and
    ''' Connection just before its Fill, so this one adapter and its single SelectCommand carry all
    ''' the queries of the request in turn.
    ''' </summary>
    Dim objCmd As OleDbDataAdapter = New OleDbDataAdapter(strSQL, objConn)
    Private objCmd_1 As OleDbCommand = New OleDbCommand(strSQL, objConn)
    ''' <summary>
    ''' Declared without a type, so it holds the Long parsed from the query string as Object. It is
    ''' concatenated into every query below.
    ''' </summary>
    Private Ocorrencia
    ''' <summary>
    ''' These counters and totals are instance fields of the page, so they start at zero for each
    ''' request and do not carry over between requests.
    ''' </summary>
    Dim NumFICHAS As Integer 'Quantidade de Fichas
    Dim NumVitimasFICHA As Integer
    ''' <summary>
    ''' i indexes the VITIMAS rows, j picks the environment 0 to 2, and k counts the full rows of
    ''' fichas. Each is assigned by its own For loop before use.
    ''' </summary>
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    '@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@@
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents tabela As System.Web.UI.WebControls.Table
    ''' <summary>
    ''' l indexes the PerguntaID rows for one victim, and m indexes the answers inside one ficha
    ''' cell. p is hidden by a local of the same name in the vehicle section.
    ''' </summary>
    Dim l As Integer
    Dim m As Integer
    Dim p As Integer

    'Required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Load and only calls the empty InitializeComponent. All real work happens in
    ''' Page_Load.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Protected WithEvents tabela2 As System.Web.UI.WebControls.Table

    ''' <summary>
    ''' Each ficha slot is two cells, operator and finish date, above one answers cell spanning
    ''' both. A row therefore holds ColunasQT slots in ColunasQT * 2 = 6 columns.
    ''' </summary>
    Dim ColunasQT As Integer = 3
    ''' <summary>
    ''' Int(100 / 6) = Int(16.67) = 16, giving '16%' per cell; six cells fill 96%.
    ''' </summary>
    Dim ColunasWidth As String = Int(100 / (ColunasQT * 2)) & "%"
    ''' <summary>
    ''' Int(100 / 3) = 33, giving '33%' for each answers cell spanning two columns; three cells fill
    ''' 99%.
    ''' </summary>
    Dim ColunasWidth2 As String = Int(100 / ColunasQT) & "%"

    ''' <summary>
    ''' Builds the whole report in order. It first fills the header labels, support requests,
    ''' requester and requester address. It then looks up call type, origin, type and reason,
    ''' followed by the occurrence address. Last, it appends one block per victim to TB1. Sections
    ''' reuse ds table names, so each one clears its table after reading it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On a postback nothing in this method runs, so no query is repeated. The table rows added
        ' here are built only on the first request, and a postback does not rebuild them.
        If Not Me.Page.IsPostBack Then
            ' Ocorrencia holds a Long, so only digits reach the SQL strings built from it below. A
            ' non-numeric OcorrenciaID makes CLng raise InvalidCastException before any query
            ' runs.
            Ocorrencia = CLng(Request.QueryString("OcorrenciaID"))
            ' Removes any session value stored under CARGADATASET before the report is built.
            ' Nothing else in this class reads or writes that key.
            Session.Remove("CARGADATASET")
            ' The RISCO column comes from a scalar subquery, so it must match at most one
            ' CLASSIFICACAO_RISCO row per RISCOCOD. With two rows for the same code, SQL Server
            ' rejects the subquery and the Fill fails.
            strSQL = "Select *, " & _
            "(select RISCODS from CLASSIFICACAO_RISCO where RISCOCOD = OCO.RISCOCOD) AS RISCO" & _
            " From Ocorrencia OCO" & _
            " where OcorrenciaID = " & Ocorrencia & ""
            ' Fill opens the connection when it is closed and closes it again afterwards. For that
            ' reason no query here opens or closes objConn itself, and the connection is not held
            ' open between queries.
            objCmd.SelectCommand.CommandText = strSQL
            objCmd.SelectCommand.Connection = objConn
            ' The first Fill into the name Ocorrencia creates that table with whatever columns
            ' SELECT * returns. All reads from the occurrence row below depend on those column
            ' names.
            objCmd.Fill(ds, "Ocorrencia")

            ' Ocorrencia holds the Long parsed from the query string, so occurrence 12345 prints
            ' as 'Nº Ocorrência: 12345', with no separators and no leading zeros.
            Label1.Text = "Nº Ocorrência: " & Ocorrencia
            ' Rows(0) requires the occurrence to exist. An unknown OcorrenciaID leaves the table
            ' empty and this line raises IndexOutOfRangeException. HH is the 24-hour clock, so 2
            ' p.m. prints as 14.
            Label2.Text = Format(ds.Tables("Ocorrencia").Rows(0)("DtHr"), "dd/MM/yyyy HH:mm:ss")
            ' The 'Apelido: ' prefix is written even when the nickname is empty. The empty case is
            ' told apart only for lblApelido1 and lblApelido below.
            Label3.Text = "Apelido: " & Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("OcorrenciaApelido").ToString())
            ' The RISCO subquery returns NULL when RISCOCOD has no CLASSIFICACAO_RISCO row. NULL's
            ' ToString is empty, which selects the '-' text.
            If ds.Tables("Ocorrencia").Rows(0)("RISCO").ToString() <> "" Then
                ' The risk description is encoded, while the trailing &nbsp; is markup added after
                ' the encoding and renders as a non-breaking space.
                Label6.Text = "Classificação de Risco: " & Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("RISCO").ToString()) & "&nbsp;"
            Else
                Label6.Text = "Classificação de Risco: -"
            End If

            ' Trim makes a complaint made only of spaces count as not recorded. The nickname test
            ' below works the same way.
            If Trim(ds.Tables("Ocorrencia").Rows(0)("QueixaDS").ToString()) = "" Then
                ' With no complaint, the heading label carries the whole message and lblQueixa is
                ' set empty, so nothing follows it on the page.
                lblQueixa1.Text = "A QUEIXA NÃO FOI CADASTRADA."
                lblQueixa.Text = ""
            Else
                lblQueixa1.Text = "A QUEIXA ERA : "
                ' The full, untrimmed complaint text is shown HTML-encoded. Trim is used only in
                ' the test above.
                lblQueixa.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("QueixaDS").ToString())
            End If

            If Trim(ds.Tables("Ocorrencia").Rows(0)("OcorrenciaApelido").ToString()) = "" Then
                lblApelido1.Text = "À ESTA OCORRÊNCIA NENHUM APELIDO FOI ATRIBUÍDO"
                lblApelido.Text = ""
            Else
                ' The nickname is encoded. Unlike the test above, it is printed as stored, with
                ' any surrounding spaces.
                lblApelido1.Text = "ATRIBUIU-SE À ESTA OCORRÊNCIA O APELIDO: "
                lblApelido.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("OcorrenciaApelido").ToString())
            End If

            ' Uses the same fixed dd/MM/yyyy HH:mm:ss pattern as Label2, so both show an identical
            ' timestamp.
            lblDtHr.Text = Format(ds.Tables("Ocorrencia").Rows(0)("DtHr"), "dd/MM/yyyy HH:mm:ss")
            ' A null final date yields an empty string, so the label stays blank. Only a real
            ' value is reformatted below.
            lblOcorrenciaFinalDT.Text = ds.Tables("Ocorrencia").Rows(0)("OcorrenciaFinalDT").ToString()
            ' Tests the label's text rather than the column. That text is empty exactly when the
            ' column held NULL.
            If lblOcorrenciaFinalDT.Text <> "" Then
                ' Reads the column again instead of the label, because Format needs the date value
                ' itself and not its default ToString text. For example, a finish at 14:05:09 on 3
                ' March 2020 prints as 03/03/2020 14:05:09.
                lblOcorrenciaFinalDT.Text = Format(ds.Tables("Ocorrencia").Rows(0)("OcorrenciaFinalDT"), "dd/MM/yyyy HH:mm:ss")
            End If
            ' These ids are read here because the occurrence row is their only source. Each is
            ' later concatenated into a lookup query read with Rows(0), so an id missing from its
            ' lookup table raises IndexOutOfRangeException there. An empty id leaves nothing after
            ' '=' and that query fails.
            Dim Ligacao = ds.Tables("Ocorrencia").Rows(0)("LigacaoTPID").ToString()
            Dim LigacaoOrigem = ds.Tables("Ocorrencia").Rows(0)("OrigemOcoCOD").ToString()
            Dim Tipo = ds.Tables("Ocorrencia").Rows(0)("TipoID").ToString()
            Dim Motivo = ds.Tables("Ocorrencia").Rows(0)("MotivoID").ToString()
            ' Read from the occurrence row together with the other ids while that row is at hand.
            Dim OperadorCad = ds.Tables("Ocorrencia").Rows(0)("OperadorID").ToString()
            ' The appended space means an empty type reads as ' ', which is why the type lookup
            ' further down tests it with Trim.
            Dim tplogr = ds.Tables("Ocorrencia").Rows(0)("LogradouroTP").ToString() & " "
            ' The separator is added only when a street exists. 'Street' and '12' print as
            ' 'Street, 12'; an empty street leaves just '12'.
            If ds.Tables("Ocorrencia").Rows(0)("Logradouro").ToString() <> "" Then
                lblLogrO.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("Logradouro").ToString()) & ", "
            Else
                lblLogrO.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("Logradouro").ToString())
            End If
            ' The number is printed as stored and encoded. It is never looked up.
            lblNumeroO.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("Numero").ToString())
            ' ' - ' is added only after a non-empty district, so the municipality and state follow
            ' without a leading dash when there is none.
            If ds.Tables("Ocorrencia").Rows(0)("Bairro").ToString() <> "" Then
                lblBairroO.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("Bairro").ToString()) & " - "
            Else
                lblBairroO.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("Bairro").ToString())
            End If
            ' CEP, reference and state are printed as stored, each HTML-encoded. The state id is
            ' shown directly, without any lookup.
            lblCEPO.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("CEP").ToString())
            lblRefO.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("ReferenciaDS").ToString())
            lblEstadoO.Text = Server.HtmlEncode(ds.Tables("Ocorrencia").Rows(0)("EstadoID").ToString())
            ' Falls back to 0 so that the requester comparison and the municipality lookup below
            ' always get a number to concatenate into their SQL.
            Dim municipio
            ' The id is kept as text when present, so the same value can later be concatenated
            ' into the requester-address query and into the municipality lookup.
            If ds.Tables("Ocorrencia").Rows(0)("MunicipioID").ToString() <> "" Then
                municipio = ds.Tables("Ocorrencia").Rows(0)("MunicipioID").ToString()
            Else
                municipio = 0
            End If
            'Chamada de Apoio
            strSQL = "select ope.OperadorNM as NOME_OPE, tas.apoiods as DESC_APOIO, " & _
            "'STATUS_APOIO' = case when oas.REGISTROST = 1 then 'SOLICITADO' else 'CANCELADO' end, " & _
            "oas.APOIODTHR as DT_SOLIC, " & _
            "(select top 1 CallingID from sbox.dbo.OCORRENCIA_IDGRAVACAO as oid where oid.OcorrenciaID = " & Ocorrencia & ") AS CAID " & _
            "from " & _
            "tb_apoio_solicitado tas " & _
            "inner Join " & _
            "ocorrencia_apoio_solicitado oas on " & _
            "(tas.APOIOCD = oas.APOIOCD) " & _
            "inner Join " & _
            "ocorrencia oco on " & _
            "(oas.ocorrenciaid = oco.ocorrenciaid) " & _
            "inner Join " & _
            "operadoresdados ope on " & _
            "(oco.OperadorID = ope.OperadorID) " & _
            "where oco.OcorrenciaID = " & Ocorrencia & " "

            ' Each requested support is joined to its description and to the occurrence's
            ' operator. The CASE maps REGISTROST 1 to SOLICITADO and any other value, NULL
            ' included, to CANCELADO. CAID comes from OCORRENCIA_IDGRAVACAO in the sbox database
            ' via TOP 1 without ORDER BY, so every support row carries the same recording id. When
            ' there are several, the database decides which one it is.
            objCmd.SelectCommand.CommandText = strSQL
            objCmd.SelectCommand.Connection = objConn
            ' The inner joins drop support rows whose APOIOCD has no description or whose
            ' occurrence operator has no OPERADORESDADOS row. Such supports are not counted, and
            ' may lead to the no-support message below.
            objCmd.Fill(ds, "APOIO")
            ' The table was filled as APOIO but is read here as Apoio and below as apoio. DataSet
            ' table lookup falls back to a case-insensitive match when exactly one table matches.
            ' That holds only while no other table in ds differs from it just by case. The same
            ' applies to VITIMAS/Vitimas, FICHANM/FichaNM, PerguntaID/PERGUNTAID,
            ' AlternativaID/ALTERNATIVAID and IdadeTP/idadetp.
            If ds.Tables("Apoio").Rows.Count <= 0 Then
                ' With no support rows, tblApoio gets a single row holding the no-support message.
                Dim TR1 = New TableRow
                Dim TD1 = New TableCell
                TD1.Text = "<font face=arial size=2><b>APOIO A OCORRÊNCIA</b></font>"
                TD1.Style.Add("BACKGROUND-COLOR", "#f5deb3")
                TD1.Style.Add("HEIGHT", "18px")
                TD1.Style.Add("TEXT-ALIGN", "CENTER")
                TD1.ColumnSpan = 2
                TD1.Text = "<font face=arial size=1>Não foi solicitado apoio.</font>"
                TR1.Cells.Add(TD1)
                TR1.Style.Add("HEIGHT", "18px")
                tblApoio.Rows.Add(TR1)
            Else
                ' With support rows, a heading row comes first, then one row per support, each
                ' with a single cell holding description, request time, status and recording id on
                ' separate lines.
                Dim TR1 = New TableRow
                Dim TD1 = New TableCell
                TD1.Text = "<font face=arial size=2><b>APOIO A OCORRÊNCIA</b></font>"
                TD1.Style.Add("BACKGROUND-COLOR", "#f5deb3")
                TD1.Style.Add("HEIGHT", "18px")
                TD1.Style.Add("TEXT-ALIGN", "CENTER")
                TR1.Cells.Add(TD1)
                TR1.Style.Add("HEIGHT", "18px")
                tblApoio.Rows.Add(TR1)
                Dim TC1 = New TableCell
                ' b starts True, so index 0 takes the first branch. Each pass flips it, which
                ' makes the branches alternate row by row.
                Dim b As Boolean = True
                ' Even indexes (0, 2, 4) take the first branch and odd indexes take the second,
                ' alternating the row background.
                For iApoio As Integer = 0 To ds.Tables("Apoio").Rows.Count - 1
                    ' With three supports, indexes 0 and 2 come here and index 1 goes to the other
                    ' branch.
                    If b = True Then
                        b = False
                        Dim TR2 = New TableRow
                        Dim TC2 = New TableCell
                        ' DT_SOLIC is printed with ToString, so its format follows the server's
                        ' current culture, unlike the fixed dd/MM/yyyy HH:mm:ss used for the
                        ' occurrence date. The same holds for every timestamp printed in the
                        ' victim sections.
                        TC2.Text = "<font face=arial size=1>" & _
                        "Desc. Apoio: " & Server.HtmlEncode(ds.Tables("apoio").Rows(iApoio)("DESC_APOIO").ToString) & _
                        "<br>Solic. Apoio: " & ds.Tables("apoio").Rows(iApoio)("DT_SOLIC").ToString & _
                        "<br>Status Apoio: " & ds.Tables("apoio").Rows(iApoio)("STATUS_APOIO").ToString & _
                        "<br>Registro de Gravação: " & Server.HtmlEncode(ds.Tables("apoio").Rows(iApoio)("CAID").ToString) & _
                        "<br></font>"
                        TC2.Style.Add("HEIGHT", "18px")
                        TC2.Style.Add("text-Align", "left")
                        TC2.Style.Add("BACKGROUND-COLOR", "#White")
                        TR2.Cells.Add(TC2)
                        TR2.Style.Add("HEIGHT", "18px")
                        tblApoio.Rows.Add(TR2)
                    Else
                        b = True
                        Dim TR3 = New TableRow
                        Dim TC4 = New TableCell
                        Dim TC5 = New TableCell
                        TC5.Text = "<font face=arial size=1>" & _
                        "Desc. Apoio: " & Server.HtmlEncode(ds.Tables("apoio").Rows(iApoio)("DESC_APOIO").ToString) & _
                        "<br>Solic. Apoio: " & ds.Tables("apoio").Rows(iApoio)("DT_SOLIC").ToString & _
                        "<br>Status Apoio: " & ds.Tables("apoio").Rows(iApoio)("STATUS_APOIO").ToString & _
                        "<br>Registro de Gravação: " & Server.HtmlEncode(ds.Tables("apoio").Rows(iApoio)("CAID").ToString) & _
                        "<br></font>"
                        TC5.Style.Add("HEIGHT", "18px")
                        TC5.Style.Add("text-Align", "left")
                        ' Odd-indexed supports get the #ffffe6 background, which sets them apart
                        ' from the even-indexed rows.
                        TC5.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                        TR3.Cells.Add(TC5)
                        TR3.Style.Add("HEIGHT", "18px")
                        tblApoio.Rows.Add(TR3)
                    End If
                Next
            End If

            ' Empties the support rows; the table itself stays in ds.
            ds.Tables("APOIO").Clear()

            '*************************************************************************************
            'End Chamada de Apoio
            '*************************************************************************************
            strSQL = "Select * From Solicitante where OcorrenciaID = " & Ocorrencia & ""
            ' Loads every requester row of the occurrence. Only Rows(0) is read below, so the
            ' occurrence needs at least one requester, or the phone lines raise
            ' IndexOutOfRangeException. With several requesters, the first row returned is the one
            ' shown.
            objCmd.SelectCommand.CommandText = strSQL
            objCmd.SelectCommand.Connection = objConn
            objCmd.Fill(ds, "Solicitante")

            ' The area code and the number are encoded separately into their own labels.
            lblTelDDD.Text = Server.HtmlEncode(ds.Tables("Solicitante").Rows(0)("TelefoneDDD").ToString())
            lblTel.Text = Server.HtmlEncode(ds.Tables("Solicitante").Rows(0)("TelefoneNM").ToString())
            ' Trim makes a name made only of spaces show as not identified.
            If Trim(ds.Tables("Solicitante").Rows(0)("SolicitanteNM").ToString()) = "" Then
                lblSolicitanteNM.Text = "SOLICITANTE NÃO IDENTIFICADO"
            Else
                lblSolicitanteNM.Text = Server.HtmlEncode(ds.Tables("Solicitante").Rows(0)("SolicitanteNM").ToString())
            End If
            ' OleDb binds each ? by position, not by name. The six AddWithValue calls below must
            ' stay in the same order as the six ? here: type, street, number, district, CEP,
            ' state. The @ names given to them are ignored. MunicipioID and OcorrenciaID are not
            ' parameters; they are concatenated into the text as numbers.
            strSQL = "SELECT * FROM solicitante WHERE " & _
                      " LogradouroTP=? and " & _
                      "Logradouro=? and " & _
                      "Numero=? and " & _
                      "Bairro=? and " & _
                      "CEP=? and " & _
                      "ESTADOID=? and " & _
                      "MunicipioID=" & municipio & "" & _
                      "and OcorrenciaID=" & Ocorrencia & ""


            ' The adapter's SelectCommand is reused here, now with ? placeholders, so the
            ' parameters added next attach to this same command object.
            objCmd.SelectCommand.CommandText = strSQL
            objCmd.SelectCommand.Connection = objConn
            ' Every value comes from the occurrence row, so a returned row means the requester
            ' address equals the occurrence address field by field. A null column arrives here as
            ' an empty string. An empty-string parameter never equals a NULL column in SQL, so a
            ' requester with any of these columns null is never reported as having the same
            ' address.
            objCmd.SelectCommand.Parameters.AddWithValue("@LogradouroTP", ds.Tables("Ocorrencia").Rows(0)("LogradouroTP").ToString())
            objCmd.SelectCommand.Parameters.AddWithValue("@Logradouro", ds.Tables("Ocorrencia").Rows(0)("Logradouro").ToString())
            objCmd.SelectCommand.Parameters.AddWithValue("@Numero", ds.Tables("Ocorrencia").Rows(0)("Numero").ToString())
            objCmd.SelectCommand.Parameters.AddWithValue("@Bairro", ds.Tables("Ocorrencia").Rows(0)("Bairro").ToString())
            objCmd.SelectCommand.Parameters.AddWithValue("@CEP", ds.Tables("Ocorrencia").Rows(0)("CEP").ToString())
            objCmd.SelectCommand.Parameters.AddWithValue("@EstadoID", ds.Tables("Ocorrencia").Rows(0)("EstadoID").ToString())
            ' Only the row count of Solicitante2 is used, to decide between the 'same address'
            ' heading and the full requester address.
            objCmd.Fill(ds, "Solicitante2") 'consulta ser o endereço do solicitante é igual o da Solicitação
            ' Must follow every parameterized Fill, because the adapter's SelectCommand is shared
            ' by all queries on the page. Binding is positional, so a leftover parameter would
            ' take the first ? of the next parameterized query. The TBS_TP_Logradouro lookup just
            ' below would then receive the occurrence's LogradouroTP in place of the requester's,
            ' since its own @COD would sit seventh in the list.
            objCmd.SelectCommand.Parameters.Clear()

            ' A returned row means the same address, so only a heading spanning two columns is
            ' shown. Otherwise the requester's own address is printed in four rows.
            If ds.Tables("Solicitante2").Rows.Count <> 0 Then
                ' The 'IGUAL' heading spans two columns and is the only row added to tblEndSol in
                ' this branch.
                Dim TR3 = New TableRow
                Dim TD3 = New TableCell
                TD3.Text = "<font face=arial size=2><b>ENDEREÇO DO SOLICITANTE - IGUAL</b></font>"
                TD3.Style.Add("BACKGROUND-COLOR", "#f5deb3")
                TD3.Style.Add("HEIGHT", "18px")
                TD3.Style.Add("TEXT-ALIGN", "CENTER")
                TD3.ColumnSpan = 2
                TR3.Cells.Add(TD3)
                TR3.Style.Add("HEIGHT", "18px")
                tblEndSol.Rows.Add(TR3)
            Else
                ' The heading here has no column span. The four rows that follow each hold one
                ' cell, for street, district and city, CEP and reference.
                Dim TR3 = New TableRow
                Dim TD3 = New TableCell
                TD3.Text = "<font face=arial size=2><b>ENDEREÇO DO SOLICITANTE</b></font>"
                TD3.Style.Add("BACKGROUND-COLOR", "#f5deb3")
                TD3.Style.Add("HEIGHT", "18px")
                TD3.Style.Add("TEXT-ALIGN", "CENTER")
                TR3.Cells.Add(TD3)
                TR3.Style.Add("HEIGHT", "18px")
                tblEndSol.Rows.Add(TR3)
                ' The first address row joins the type text, the street with its ', ' and the
                ' number. Type 'Rua', street 'Flores' and number '12' print as 'Rua Flores, 12'.
                Dim TR7 = New TableRow
                Dim TC7 = New TableCell
                Dim TD7 = New TableCell
                Dim tplogr1 = ds.Tables("Solicitante").Rows(0)("LogradouroTP").ToString()

                ' tplogr1 is text; Val reads a null (empty string) as 0, so a requester without a
                ' street type prints none instead of failing the conversion.
                If Val(tplogr1) <> 0 Then
                    strSQL = "Select * From TBS_TP_Logradouro where COD =?"
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' The raw code text is bound as @COD. Since it is the only parameter, the
                    ' Clear below resets the shared command before anything else runs.
                    objCmd.SelectCommand.Parameters.AddWithValue("@COD", tplogr1)
                    objCmd.Fill(ds, "TBS_TP_Logradouro")
                    objCmd.SelectCommand.Parameters.Clear()
                    ' Rows(0) expects the code to exist in TBS_TP_Logradouro; an unknown code
                    ' raises IndexOutOfRangeException. From here on the variable holds display
                    ' text with a trailing space instead of the code.
                    tplogr1 = ds.Tables("TBS_TP_Logradouro").Rows(0)("Logradouro").ToString() & " "
                    ' Cleared right after the read, because the occurrence type lookup further
                    ' down fills the same table name and reads Rows(0). Without the Clear, it
                    ' would read this requester's type.
                    ds.Tables("TBS_TP_Logradouro").Clear()
                Else
                    ' A single space stands in for the type, so the address line then starts with
                    ' that space before the street.
                    tplogr1 = " "
                End If
                Dim lograd As String
                ' As for the occurrence address, ', ' is appended only after a non-empty street,
                ' so an empty street leaves just the number.
                If ds.Tables("Solicitante").Rows(0)("Logradouro").ToString() <> "" Then
                    lograd = ds.Tables("Solicitante").Rows(0)("Logradouro").ToString() & ", "
                Else
                    lograd = ds.Tables("Solicitante").Rows(0)("Logradouro").ToString()
                End If

                ' The joined text is HTML-encoded as one string. The font tags stay outside the
                ' encoding.
                TD7.Text = "<font face=arial size=1>" & Server.HtmlEncode(tplogr1 & lograd & ds.Tables("Solicitante").Rows(0)("Numero").ToString()) & "</font>"
                TD7.Style.Add("HEIGHT", "18px")
                TD7.Style.Add("text-Align", "left")
                TD7.Style.Add("BACKGROUND-COLOR", "#White")
                TR7.Cells.Add(TD7)
                TR7.Style.Add("HEIGHT", "18px")
                tblEndSol.Rows.Add(TR7)

                Dim TR4 = New TableRow
                Dim TC4 = New TableCell
                Dim TD4 = New TableCell
                ' ' - ' follows the district only when one exists, so a requester without a
                ' district prints 'Cidade - SP' with no leading dash.
                Dim bairro
                If ds.Tables("Solicitante").Rows(0)("Bairro").ToString() <> "" Then
                    bairro = ds.Tables("Solicitante").Rows(0)("Bairro").ToString() & " - "
                Else
                    bairro = ds.Tables("Solicitante").Rows(0)("Bairro").ToString()
                End If
                Dim mun1 = ds.Tables("Solicitante").Rows(0)("MunicipioID").ToString()
                ' Uses the same numeric conversion as tplogr1. The code is concatenated into the
                ' SQL, Rows(0) expects a matching municipality, and mun1 is then reused for the
                ' display text 'Name - '.
                If Val(mun1) <> 0 Then
                    ' The text in mun1, not Val's result, goes into the SQL without quotes.
                    strSQL = "Select * From TBS_Municipios_IBGE where COD_Municipio =" & mun1 & ""
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    objCmd.Fill(ds, "TBS_Municipios_IBGE")
                    mun1 = ds.Tables("TBS_Municipios_IBGE").Rows(0)("Municipio").ToString() & " - "
                    ' Cleared because the occurrence municipality lookup below fills the same
                    ' table and reads Rows(0).
                    ds.Tables("TBS_Municipios_IBGE").Clear()
                Else
                    mun1 = " "
                End If
                ' The district, municipality and state are encoded as one string. 'Centro - ',
                ' 'Cidade - ' and 'SP' print as 'Centro - Cidade - SP'. With no municipality code,
                ' mun1 is a single space.
                TD4.Text = "<font face=arial size=1>" & Server.HtmlEncode(bairro & mun1 & ds.Tables("Solicitante").Rows(0)("EstadoID").ToString()) & "</font>"
                TD4.Style.Add("HEIGHT", "18px")
                TD4.Style.Add("text-Align", "left")
                TD4.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                TR4.Cells.Add(TD4)
                TR4.Style.Add("HEIGHT", "18px")
                tblEndSol.Rows.Add(TR4)
                '----
                Dim TR5 = New TableRow
                Dim TD5 = New TableCell
                ' The CEP is printed as stored after the fixed 'CEP :' label.
                TD5.Text = "<font face=arial size=1>CEP :" & Server.HtmlEncode(ds.Tables("Solicitante").Rows(0)("CEP").ToString()) & "</font>"
                TD5.Style.Add("HEIGHT", "18px")
                TD5.Style.Add("text-Align", "left")
                TD5.Style.Add("BACKGROUND-COLOR", "#White")
                TR5.Cells.Add(TD5)
                TR5.Style.Add("HEIGHT", "18px")
                tblEndSol.Rows.Add(TR5)
                '-----
                Dim TR6 = New TableRow
                Dim TD6 = New TableCell
                ' The reference text is encoded, and an empty one leaves just the label.
                TD6.Text = "<font face=arial size=1>PONTO DE REFERÊNCIA :" & Server.HtmlEncode(ds.Tables("Solicitante").Rows(0)("ReferenciaDS").ToString()) & "</font>"
                TD6.Style.Add("HEIGHT", "18px")
                TD6.Style.Add("text-Align", "left")
                TD6.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                TR6.Cells.Add(TD6)
                TR6.Style.Add("HEIGHT", "18px")
                tblEndSol.Rows.Add(TR6)
            End If
            ' Both values are read from the requester row here because the Clear just below
            ' removes that row.
            Dim Solicitante1 = ds.Tables("Solicitante").Rows(0)("RelSolicitanteVitimaID").ToString()
            Dim tipologia = ds.Tables("Solicitante").Rows(0)("EmocionalID").ToString() 'cria variavel com a determinaçao da Tipologia 
            ' Cleared only after the last read of the requester row above.
            ds.Tables("Solicitante").Clear()
            ' Solicitante2 is cleared as well, so neither requester table keeps rows into the
            ' victim section.
            ds.Tables("Solicitante2").Clear()
            '*****Tipo de Ligação*****
            strSQL = "Select * From LigacaoTP where LigacaoTPID =" & Ligacao & ""
            ' Each lookup in this chain follows the same steps: set the text and connection, Fill
            ' a table named after the lookup, read its description from Rows(0), then Clear. The
            ' value concatenated here is the LigacaoTPID text read from the occurrence row.
            objCmd.SelectCommand.CommandText = strSQL
            objCmd.SelectCommand.Connection = objConn
            objCmd.Fill(ds, "LigacaoTP")
            ' The call-type description is HTML-encoded into its label.
            lblTpLigacao.Text = Server.HtmlEncode(ds.Tables("LigacaoTP").Rows(0)("LigacaoTPDS").ToString())
            ds.Tables("LigacaoTP").Clear()
            '*****Origem da Ocorrencia*****
            strSQL = "Select * From OrigemOco where OrigemOcoCOD =" & LigacaoOrigem & ""
            ' Uses the OrigemOcoCOD read earlier from the occurrence row, and follows the same
            ' steps as the call-type lookup.
            objCmd.SelectCommand.CommandText = strSQL
            objCmd.SelectCommand.Connection = objConn
            objCmd.Fill(ds, "OrigemOco")
            lblOrigem.Text = Server.HtmlEncode(ds.Tables("OrigemOco").Rows(0)("OrigemOcoDS").ToString())
            ds.Tables("OrigemOco").Clear()
            '*****Tipo da Ocorrencia*****
            strSQL = "Select * From Tipo where TipoID =" & Tipo & ""
            ' TipoID from the occurrence row selects the type description. This runs only after
            ' origin has already succeeded.
            objCmd.SelectCommand.CommandText = strSQL
            objCmd.SelectCommand.Connection = objConn
            objCmd.Fill(ds, "Tipo")
            lblTpOcorrencia.Text = Server.HtmlEncode(ds.Tables("Tipo").Rows(0)("TipoDS").ToString())
            ds.Tables("Tipo").Clear()
            '*****Tipo do Motivo*****
            strSQL = "Select * From Motivo where MotivoID =" & Motivo & ""
            ' The reason lookup is the last of the four. Any missing id in the chain stops the
            ' page at the step that reads it.
            objCmd.SelectCommand.CommandText = strSQL
            objCmd.SelectCommand.Connection = objConn
            objCmd.Fill(ds, "Motivo")
            lblMotOcorrencia.Text = Server.HtmlEncode(ds.Tables("Motivo").Rows(0)("MotivoDS").ToString())
            ds.Tables("Motivo").Clear()
            '****Ocorrencia****
            If Trim(tplogr) <> "" Then
                strSQL = "Select * From TBS_TP_Logradouro where COD =?"
                objCmd.SelectCommand.CommandText = strSQL
                objCmd.SelectCommand.Connection = objConn
                ' tplogr still carries the space appended when it was read, so code 5 is bound as
                ' '5 '. Unlike the requester path, the value is bound without a Val check.
                objCmd.SelectCommand.Parameters.AddWithValue("@COD", tplogr)
                objCmd.Fill(ds, "TBS_TP_Logradouro")
                objCmd.SelectCommand.Parameters.Clear()
                ' Unlike the requester lookup, an unknown code here is tolerated and shows a
                ' blank.
                If ds.Tables("TBS_TP_Logradouro").Rows.Count <> 0 Then
                    ' The type description is encoded into lblTpLogrO, which sits in front of the
                    ' street label.
                    lblTpLogrO.Text = Server.HtmlEncode(ds.Tables("TBS_TP_Logradouro").Rows(0)("Logradouro").ToString())
                Else
                    lblTpLogrO.Text = " "
                End If
                ' Cleared before the victim loop, which runs the same lookup per victim and reads
                ' its Rows(0).
                ds.Tables("TBS_TP_Logradouro").Clear()
            Else
                lblTpLogrO.Text = " "
            End If


            ' municipio is 0 when the column was empty, and Trim(0) is '0', so this lookup always
            ' runs. When no TBS_Municipios_IBGE row has that code, the label falls back to a
            ' single space.
            If Trim(municipio) <> "" Then
                strSQL = "Select * From TBS_Municipios_IBGE where COD_Municipio =" & municipio & ""
                objCmd.SelectCommand.CommandText = strSQL
                objCmd.SelectCommand.Connection = objConn
                objCmd.Fill(ds, "TBS_Municipios_IBGE")
                If ds.Tables("TBS_Municipios_IBGE").Rows.Count <> 0 Then
                    ' ' - ' is appended after the encoded name so the state label follows it,
                    ' giving 'Cidade - SP'.
                    lblMunicipioO.Text = Server.HtmlEncode(ds.Tables("TBS_Municipios_IBGE").Rows(0)("Municipio").ToString()) + " - "
                Else
                    lblMunicipioO.Text = " "
                End If
                ' Cleared because each victim's address below fills TBS_Municipios_IBGE again and
                ' reads Rows(0).
                ds.Tables("TBS_Municipios_IBGE").Clear()
            Else
                lblMunicipioO.Text = " "
            End If

            '*****Vitimas*****
            strSQL = "Select * from vitimas where OcorrenciaID=" & Ocorrencia & " order by VitimaID ASC"
            ' The ORDER BY on VitimaID fixes the order of the victim blocks in TB1, lowest id
            ' first.
            objCmd.SelectCommand.CommandText = strSQL
            objCmd.SelectCommand.Connection = objConn
            objCmd.Fill(ds, "VITIMAS")

            ' The count decides the label text. 1 gives '1 Vítima', 3 gives '3 Vítimas', and 0
            ' goes to the 'Sem Vítimas' branch at the end.
            If ds.Tables("VITIMAS").Rows.Count <> 0 Then
                If ds.Tables("VITIMAS").Rows.Count = 1 Then
                    Label4.Text = ds.Tables("VITIMAS").Rows.Count.ToString & " Vítima"
                Else
                    Label4.Text = ds.Tables("VITIMAS").Rows.Count.ToString & " Vítimas"
                End If
                ' i, like j, k, l and m, is a class field used as a loop counter. The nested loops
                ' all share the class scope, so each must keep its own counter.
                For i = 0 To ds.Tables("VITIMAS").Rows.Count - 1
                    ' Each victim block in TB1 starts here. Its rows are added in a fixed order:
                    ' heading, name, age and sex, address lines, document, CNS, belongings, then
                    ' the nested section tables.
                    Dim TR71 = New TableRow
                    Dim TC71 = New TableCell
                    TC71.Text = "<Font face=arial size=2><b>VÍTIMAS</b></font>"
                    TC71.Style.Add("text-align", "center")
                    TC71.Style.Add("BACKGROUND-COLOR", "#f5deb3")
                    TC71.Style.Add("HEIGHT", "18px")
                    TR71.Cells.Add(TC71)
                    TR71.Style.Add("HEIGHT", "18px")
                    ' The VÍTIMAS heading is repeated at the top of every victim's block.
                    TB1.Rows.Add(TR71)
                    ' The name is printed one of three ways: with its classification, alone when
                    ' the classification id has no row, or alone when the victim has no
                    ' classification id.
                    If ds.Tables("VITIMAS").Rows(i)("ClassifVitimaID").ToString() <> "" Then
                        ' The classification id is concatenated as text. This query runs only when
                        ' the victim has one.
                        strSQL = "Select ClassifVitimaDS " & _
                                "from ClassifVitima where ClassifVitimaID=" & ds.Tables("VITIMAS").Rows(i)("ClassifVitimaID").ToString()
                        objCmd.SelectCommand.CommandText = strSQL
                        objCmd.SelectCommand.Connection = objConn
                        ' Filled and cleared once per victim, so Rows(0) below always belongs to
                        ' this victim's classification.
                        objCmd.Fill(ds, "ClassifVitima")
                        If ds.Tables("ClassifVitima").Rows.Count <> 0 Then
                            Dim TR1 = New TableRow
                            Dim TC1 = New TableCell
                            ' Both the name and the classification are encoded, giving for example
                            ' 'Nome - Classificação' in a single cell.
                            TC1.Text = "<font face=arial size=1>&nbsp;" + Server.HtmlEncode(ds.Tables("Vitimas").Rows(i)("VitimaNM").ToString()) + " - " + Server.HtmlEncode(ds.Tables("ClassifVitima").Rows(0)("ClassifVitimaDS").ToString()) + "</font>"
                            TC1.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                            TC1.Style.Add("HEIGHT", "18px")
                            TR1.Cells.Add(TC1)
                            TR1.Style.Add("HEIGHT", "18px")
                            TB1.Rows.Add(TR1)
                        Else
                            Dim TR1 = New TableRow
                            Dim TC1 = New TableCell
                            TC1.Text = "<font face=arial size=1>&nbsp;" + Server.HtmlEncode(ds.Tables("Vitimas").Rows(i)("VitimaNM").ToString()) + "</font>"
                            TC1.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                            TC1.Style.Add("HEIGHT", "18px")
                            TR1.Cells.Add(TC1)
                            TR1.Style.Add("HEIGHT", "18px")
                            TB1.Rows.Add(TR1)
                        End If
                        ' Without this Clear, the next victim's Fill would append rows, and
                        ' Rows(0) would still return the first victim's classification.
                        ds.Tables("ClassifVitima").Clear()
                    Else
                        Dim TR1 = New TableRow
                        Dim TC1 = New TableCell
                        TC1.Text = "<font face=arial size=1>&nbsp;" + Server.HtmlEncode(ds.Tables("Vitimas").Rows(i)("VitimaNM").ToString()) + "</font>"
                        TC1.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC1.Style.Add("HEIGHT", "18px")
                        TR1.Cells.Add(TC1)
                        TR1.Style.Add("HEIGHT", "18px")
                        TB1.Rows.Add(TR1)
                    End If

                    Dim vsexo As String
                    Dim vidade
                    ' Only 'M' and 'F' map to a word. Anything else, including null, shows '-'.
                    If ds.Tables("Vitimas").Rows(i)("Sexo").ToString() = "M" Then
                        vsexo = ("Masculino")
                    ElseIf ds.Tables("Vitimas").Rows(i)("Sexo").ToString() = "F" Then
                        vsexo = ("Feminino")
                    Else
                        vsexo = ("-")
                    End If
                    If ds.Tables("Vitimas").Rows(i)("IdadeTP").ToString() <> "" Then
                        vidade = ds.Tables("Vitimas").Rows(i)("IdadeTP").ToString()
                    Else
                        ' 0 keeps the concatenated SQL well formed when IdadeTP is empty. If no
                        ' IdadeTP row matches, the age unit stays blank.
                        vidade = 0
                    End If
                    ' vidade is either the IdadeTP text from the victim row or 0, and goes into
                    ' the SQL without quotes.
                    strSQL = "Select IdadeTPDS from IdadeTP where IdadeTP=" & vidade
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' Filled and cleared per victim, so each victim's age unit comes from its own
                    ' query.
                    objCmd.Fill(ds, "IdadeTP")
                    ' Starts empty, so a victim whose IdadeTP has no match shows only the number
                    ' before SEXO.
                    Dim string_tipoidade As String = ""
                    If ds.Tables("idadetp").Rows.Count <> 0 Then
                        If ds.Tables("IdadeTP").Rows.Count <> 0 Then
                            string_tipoidade = ds.Tables("IdadeTP").Rows(0)("IdadeTPDS").ToString()
                        Else
                            string_tipoidade = ""
                        End If
                    End If
                    ds.Tables("IdadeTP").Clear()

                    Dim TR2 = New TableRow
                    Dim TC2 = New TableCell
                    ' Prints, for example, 'IDADE : 3 ' followed by the unit text and then SEXO.
                    ' vsexo is always one of three fixed strings, so it is not encoded.
                    TC2.Text = "<font face=arial size=1>IDADE : " + Server.HtmlEncode(ds.Tables("Vitimas").Rows(i)("Idade").ToString()) + " " + Server.HtmlEncode(string_tipoidade) + "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;SEXO : " + vsexo + "</font>"
                    TC2.Style.Add("HEIGHT", "18px")
                    TC2.Style.Add("text-Align", "left")
                    TC2.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                    TR2.Cells.Add(TC2)
                    TR2.Style.Add("HEIGHT", "18px")
                    TB1.Rows.Add(TR2)

                    Dim TplogrV As String
                    ' Unlike the requester lookup, this one always runs, even when the victim's
                    ' type is empty. In that case the empty string is bound, and a miss falls back
                    ' to ' '.
                    strSQL = "Select Logradouro from TBS_TP_Logradouro where Cod=?"
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' Bound as a parameter and cleared right after the Fill, which leaves the
                    ' shared SelectCommand without parameters for the next query.
                    objCmd.SelectCommand.Parameters.AddWithValue("@Cod", ds.Tables("Vitimas").Rows(i)("LogradouroTP").ToString())
                    objCmd.Fill(ds, "TBS_TP_Logradouro")
                    objCmd.SelectCommand.Parameters.Clear()
                    If ds.Tables("TBS_TP_Logradouro").Rows.Count <> 0 Then
                        ' The type text gets a trailing space so that the street follows it
                        ' directly, as in 'Rua Flores, 12'.
                        TplogrV = ds.Tables("TBS_TP_Logradouro").Rows(0)("Logradouro").ToString() & " "
                    Else
                        TplogrV = " "
                    End If
                    ' Cleared per victim for the same reason as the classification table:
                    ' otherwise Rows(0) would keep the first victim's type.
                    ds.Tables("TBS_TP_Logradouro").Clear()
                    Dim TlogradV As String
                    If ds.Tables("Vitimas").Rows(i)("Logradouro").ToString() <> "" Then
                        TlogradV = ds.Tables("Vitimas").Rows(i)("Logradouro").ToString() & ", "
                    Else
                        TlogradV = ds.Tables("Vitimas").Rows(i)("Logradouro").ToString()
                    End If

                    ' Type, street and number are encoded together as one string into a single
                    ' cell.
                    Dim TR3 = New TableRow
                    Dim TC3 = New TableCell
                    TC3.Text = "<font face=arial size=1>" & Server.HtmlEncode(TplogrV & _
                    TlogradV & ds.Tables("Vitimas").Rows(i)("Numero").ToString()) & "</font>"
                    TC3.Style.Add("HEIGHT", "18px")
                    TC3.Style.Add("text-Align", "left")
                    TC3.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                    TR3.Cells.Add(TC3)
                    TR3.Style.Add("HEIGHT", "18px")
                    TB1.Rows.Add(TR3)

                    Dim TR4 = New TableRow
                    Dim TC4 = New TableCell
                    Dim vbairro
                    ' Same rule as the other addresses: ' - ' follows only a non-empty district.
                    If ds.Tables("Vitimas").Rows(i)("Bairro").ToString() <> "" Then
                        vbairro = ds.Tables("Vitimas").Rows(i)("Bairro").ToString() & " - "
                    Else
                        vbairro = ds.Tables("Vitimas").Rows(i)("Bairro").ToString()
                    End If

                    Dim vmun1
                    If ds.Tables("Vitimas").Rows(i)("MunicipioID").ToString() <> "" Then
                        vmun1 = ds.Tables("Vitimas").Rows(i)("MunicipioID").ToString()
                    Else
                        ' 0 keeps the concatenated SQL valid. When no municipality matches, a
                        ' single space is shown.
                        vmun1 = 0
                    End If

                    ' vmun1 is either the victim's MunicipioID text or 0, concatenated unquoted.
                    strSQL = "Select Municipio from TBS_Municipios_IBGE where Cod_Municipio=" & vmun1
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    objCmd.Fill(ds, "TBS_Municipios_IBGE")

                    Dim vmun As String
                    ' A matching municipality yields 'Name - ', while a miss yields one space, so
                    ' the state still prints.
                    If ds.Tables("TBS_Municipios_IBGE").Rows.Count <> 0 Then
                        vmun = ds.Tables("TBS_Municipios_IBGE").Rows(0)("Municipio").ToString() & " - "
                    Else
                        vmun = " "
                    End If
                    ' Cleared per victim so the next victim's Rows(0) is its own municipality.
                    ds.Tables("TBS_Municipios_IBGE").Clear()
                    TC4.Text = "<font face=arial size=1>" & Server.HtmlEncode(vbairro & vmun & _
                    ds.Tables("Vitimas").Rows(i)("EstadoID").ToString()) & "</font>"
                    TC4.Style.Add("HEIGHT", "18px")
                    TC4.Style.Add("text-Align", "left")
                    TC4.Style.Add("BACKGROUND-COLOR", "#White")
                    TR4.Cells.Add(TC4)
                    TR4.Style.Add("HEIGHT", "18px")
                    TB1.Rows.Add(TR4)

                    Dim TR5 = New TableRow
                    Dim TC5 = New TableCell
                    ' The CEP is encoded, and an empty value leaves just 'CEP: '.
                    TC5.Text = "<font face=arial size=1>" & "CEP: " & Server.HtmlEncode(ds.Tables("Vitimas").Rows(i)("Cep").ToString()) & "</font>"
                    TC5.Style.Add("HEIGHT", "18px")
                    TC5.Style.Add("text-Align", "left")
                    TC5.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                    TR5.Cells.Add(TC5)
                    TR5.Style.Add("HEIGHT", "18px")
                    TB1.Rows.Add(TR5)
                    '---END---Bloco de Endereço  Vítimas -------
                    Dim tipodoc
                    ' Read as text so it can be concatenated into the issuer lookup below.
                    If ds.Tables("Vitimas").Rows(i)("DocumentoTP").ToString() <> "" Then
                        tipodoc = ds.Tables("Vitimas").Rows(i)("DocumentoTP").ToString()
                    Else
                        ' 0 keeps the concatenated SQL valid when the victim has no document type.
                        tipodoc = 0
                    End If
                    ' Looks up the issuing body's abbreviation by the victim's document type code.
                    strSQL = "Select Sigla from TBS_ORGAO_EMISSOR_DOC_IDENTIDADE where Cod=" & tipodoc
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    objCmd.Fill(ds, "TBS_ORGAO_EMISSOR_DOC_IDENTIDADE")
                    ' Left unassigned when no row matches. Concatenation treats that as empty
                    ' text, so the document line then ends in ' - '.
                    Dim Vdocumento As String
                    If ds.Tables("TBS_ORGAO_EMISSOR_DOC_IDENTIDADE").Rows.Count <> 0 Then
                        If ds.Tables("TBS_ORGAO_EMISSOR_DOC_IDENTIDADE").Rows.Count <> 0 Then
                            Vdocumento = ds.Tables("TBS_ORGAO_EMISSOR_DOC_IDENTIDADE").Rows(0)("Sigla").ToString()
                        Else
                            Vdocumento = ""
                        End If
                    End If
                    ' Cleared per victim so the next victim's document line is built from its own
                    ' lookup.
                    ds.Tables("TBS_ORGAO_EMISSOR_DOC_IDENTIDADE").Clear()

                    Dim TR11 = New TableRow
                    Dim TC11 = New TableCell
                    ' The line prints the document number, ' - ', then the issuer abbreviation,
                    ' for example 'DOCUMENTO : 123 - SSP'. Both parts are encoded.
                    TC11.Text = "<font face=arial size=1>DOCUMENTO : " + Server.HtmlEncode(ds.Tables("Vitimas").Rows(i)("DocumentoNM").ToString()) & " - " & Server.HtmlEncode(Vdocumento) & "</font>"
                    TC11.Style.Add("HEIGHT", "18px")
                    TC11.Style.Add("text-Align", "left")
                    TC11.Style.Add("BACKGROUND-COLOR", "#white")
                    TR11.Cells.Add(TC11)
                    TR11.Style.Add("HEIGHT", "18px")
                    TB1.Rows.Add(TR11)

                    Dim TR12 = New TableRow
                    Dim TC12 = New TableCell
                    ' The CNS number is encoded as stored.
                    TC12.Text = "<font face=arial size=1>CNS : " & Server.HtmlEncode(ds.Tables("Vitimas").Rows(i)("CNS").ToString()) & "</font>"
                    TC12.Style.Add("HEIGHT", "18px")
                    TC12.Style.Add("text-Align", "left")
                    TC12.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                    TR12.Cells.Add(TC12)
                    TR12.Style.Add("HEIGHT", "18px")
                    TB1.Rows.Add(TR12)

                    Dim vpertence = "-"

                    Dim TR13 = New TableRow
                    Dim TC13 = New TableCell
                    ' vpertence is written without encoding.
                    TC13.Text = "<font face=arial size=1>PERTENCES : " & vpertence & "</font>"
                    TC13.Style.Add("HEIGHT", "18px")
                    TC13.Style.Add("text-Align", "left")
                    TC13.Style.Add("BACKGROUND-COLOR", "#white")
                    TR13.Cells.Add(TC13)
                    TR13.Style.Add("HEIGHT", "18px")
                    TB1.Rows.Add(TR13)

                    'AVALIAÇÃO DAS VÍTIMAS
                    Dim TB5 = New Table
                    ' TB5 is a new table for each victim. It collects all the questionnaire rows
                    ' and is finally placed, at full width, inside a single cell of TB1.
                    Dim TR51 = New TableRow
                    Dim TC51 = New TableCell
                    TC51.Text = "<Font face=arial size=2><b>AVALIAÇÃO</b></font>"
                    TC51.Style.Add("text-align", "center")
                    TC51.Style.Add("BACKGROUND-COLOR", "#f5deb3") 'cor fundo
                    TC51.Style.Add("HEIGHT", "18px")
                    ' ColunasQT * 2 = 6. Every ficha slot uses two columns, so full-width rows of
                    ' this table span all six.
                    TC51.ColumnSpan = ColunasQT * 2
                    TR51.Cells.Add(TC51)
                    TR51.Style.Add("HEIGHT", "18px")
                    TB5.Rows.Add(TR51)

                    ' This query only tests whether the victim has any questionnaire answers and
                    ' supplies the name for the sub-heading. It returns at most one row per victim
                    ' and name.
                    strSQL = "Select distinct QuestionarioRespostas.VitimaID,Vitimas.VitimaNM" &
                    " from QuestionarioRespostas inner join Vitimas on (QuestionarioRespostas.VitimaID=Vitimas.VitimaID) " &
                    "Where QuestionarioRespostas.OcorrenciaID=" & Ocorrencia & _
                    " and QuestionarioRespostas.VitimaID=" + ds.Tables("Vitimas").Rows(i)("VitimaID").ToString() & " order by QuestionarioRespostas.VitimaID ASC"

                    ' Only the row count and the name of the first row are used from this query.
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' The table is cleared after the If/Else below, once per victim.
                    objCmd.Fill(ds, "VITIMAS_Avaliacao")

                    If ds.Tables("VITIMAS_Avaliacao").Rows.Count <> 0 Then
                        Dim TR101 = New TableRow
                        Dim TC101 = New TableCell
                        ' The name comes from the Vitimas join here rather than from the VITIMAS
                        ' row, and is encoded.
                        TC101.Text = "<font face=arial size=1><B>&nbsp;" + Server.HtmlEncode(ds.Tables("VITIMAS_Avaliacao").Rows(0)("VitimaNM").ToString()) + "</b></font>"
                        TC101.Style.Add("BACKGROUND-COLOR", "#f1d4a3")
                        TC101.Style.Add("HEIGHT", "18px")
                        TC101.ColumnSpan = ColunasQT * 2
                        TR101.Cells.Add(TC101)
                        TR101.Style.Add("HEIGHT", "18px")
                        TB5.Rows.Add(TR101)

                        ' Returns the distinct questions the victim has answers for, in PerguntaID
                        ' order. Each one gets a heading row followed by the three environment
                        ' sections.
                        strSQL = "Select distinct QUEST_PERGUNTA.PerguntaDS,QuestionarioRespostas.PerguntaID" & _
                        " from QuestionarioRespostas inner join QUEST_PERGUNTA ON(QuestionarioRespostas.PerguntaID=QUEST_PERGUNTA.PERGUNTAID) " & _
                         "Where QuestionarioRespostas.OcorrenciaID=" & Ocorrencia & _
                         " and QuestionarioRespostas.VitimaID=" + ds.Tables("VITIMAS").Rows(i)("VitimaID").ToString( _
                         ) & " order by QuestionarioRespostas.PerguntaID ASC"
                        ' The SQL is built from the current victim's VitimaID, so the questions
                        ' differ per victim.
                        objCmd.SelectCommand.CommandText = strSQL
                        objCmd.SelectCommand.Connection = objConn
                        ' The table is named after the PerguntaID column. The ficha and answers
                        ' queries below read PERGUNTAID from row l of this table.
                        objCmd.Fill(ds, "PerguntaID")

                        If ds.Tables("PerguntaID").Rows.Count <> 0 Then
                            ' For each question, one heading row plus three environment sections
                            ' are added to TB5 before moving to the next question.
                            For l = 0 To ds.Tables("PerguntaID").Rows.Count - 1

                                Dim TR111 = New TableRow
                                Dim TC111 = New TableCell
                                ' The question text is encoded and spans all six columns.
                                TC111.Text = "<font face=arial size=1><b>" + Server.HtmlEncode(ds.Tables("PerguntaID").Rows(l)("PerguntaDS").ToString()) + "</b></font>"
                                TC111.Style.Add("BACKGROUND-COLOR", "#ffe2b1")
                                TC111.Style.Add("HEIGHT", "18px")
                                TC111.ColumnSpan = ColunasQT * 2
                                TR111.Cells.Add(TC111)
                                TR111.Style.Add("HEIGHT", "18px")
                                TB5.Rows.Add(TR111)
                                ' j selects the environment, sent as TPAMBIENTEID = j + 1. Value 1
                                ' is shown under À DISTÂNCIA, 2 under NO LOCAL and 3 under EM
                                ' TRANSPORTE. The heading row for each environment is added even
                                ' when that environment has no fichas.
                                For j = 0 To 2
                                    'Cabecalho

                                    If j = 0 Then
                                        Dim TR8 = New TableRow
                                        Dim TD8 = New TableCell
                                        ' The spaced letters and &nbsp; padding are fixed markup,
                                        ' with nothing taken from the data.
                                        TD8.Text = "&nbsp;&nbsp;<font face=arial size=1><B><i>" & "À&nbsp;&nbsp;&nbsp;&nbsp;D I S T Â N C I A </i></b></font>"
                                        TD8.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                                        TD8.Style.Add("HEIGHT", "18px")
                                        TD8.Style.Add("FONT-SIZE", "11px")
                                        TD8.ColumnSpan = ColunasQT * 2
                                        TR8.Cells.Add(TD8)
                                        TR8.Style.Add("HEIGHT", "18px")
                                        TB5.Rows.Add(TR8)
                                    ElseIf j = 1 Then
                                        Dim TR8 = New TableRow
                                        Dim TD8 = New TableCell
                                        TD8.Text = "&nbsp;&nbsp;<font face=arial size=1><b><i>" & "N O&nbsp;&nbsp;&nbsp;&nbsp;L O C A L </i></b></font>"
                                        TD8.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                                        TD8.Style.Add("HEIGHT", "18px")
                                        TD8.Style.Add("FONT-SIZE", "11px")
                                        TD8.ColumnSpan = ColunasQT * 2
                                        TR8.Cells.Add(TD8)
                                        TR8.Style.Add("HEIGHT", "18px")
                                        TB5.Rows.Add(TR8)
                                    ElseIf j = 2 Then
                                        Dim TR8 = New TableRow
                                        Dim TD8 = New TableCell
                                        TD8.Text = "&nbsp;&nbsp;<font face=arial size=1><b><i>" & "E M&nbsp;&nbsp;&nbsp;&nbsp;T R A N S P O R T E </i></b></font>"
                                        TD8.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                                        TD8.Style.Add("HEIGHT", "18px")
                                        TD8.Style.Add("FONT-SIZE", "11px")
                                        TD8.ColumnSpan = ColunasQT * 2
                                        TR8.Cells.Add(TD8)
                                        TR8.Style.Add("HEIGHT", "18px")
                                        TB5.Rows.Add(TR8)
                                    End If
                                    ' Returns one row per distinct combination of ficha number,
                                    ' finish date and operator for this victim, environment and
                                    ' question, ordered by ficha number. NumFichas counts these
                                    ' rows, so a ficha whose answers carry two finish dates or two
                                    ' operators fills two slots.
                                    strSQL = "Select distinct QuestionarioRespostas.FICHANM,QuestionarioRespostas.QuestFinalizaDT,OperadoresDados.OperadorNM" & _
                                    " from QuestionarioRespostas inner join OperadoresDados on(QuestionarioRespostas.OperadorID=OperadoresDados.OperadorID) where QuestionarioRespostas.OcorrenciaID=" & Ocorrencia & _
                                    " and QuestionarioRespostas.VitimaID=" + ds.Tables("VITIMAS").Rows(i)("VITIMAID").ToString() + _
                                    " and QuestionarioRespostas.TPAMBIENTEID=" + (j + 1).ToString() & _
                                    " and QuestionarioRespostas.PerguntaID=" + ds.Tables("PERGUNTAID").Rows(l)("PERGUNTAID").ToString() + _
                                    " order by QuestionarioRespostas.fichanm asc"
                                    ' The environment is sent as (j + 1).ToString(), so j = 0
                                    ' queries TPAMBIENTEID=1.
                                    objCmd.SelectCommand.CommandText = strSQL
                                    objCmd.SelectCommand.Connection = objConn
                                    ' Each environment's fichas come from their own Fill into
                                    ' FICHANM, and that table is cleared once the environment's
                                    ' rows are built.
                                    objCmd.Fill(ds, "FICHANM")
                                    ' When an environment has no fichas, only its heading row
                                    ' appears in TB5.
                                    If ds.Tables("FICHANM").Rows.Count <> 0 Then
                                        'Aqui pega o total de fichas.
                                        Dim NumFichas As Integer
                                        ' The local NumFichas hides the class field NumFICHAS,
                                        ' because Visual Basic names ignore case. The field is not
                                        ' touched here.
                                        NumFichas = ds.Tables("FichaNM").Rows.Count()
                                        ' t is reassigned by each For that uses it. z starts at 0
                                        ' for each environment and walks the FICHANM rows in
                                        ' order.
                                        Dim t As Integer = 0
                                        Dim z As Integer = 0

                                        ' FC is the number of full rows of ColunasQT fichas. Int
                                        ' floors the floating division: 7 fichas give Int(7 / 3) =
                                        ' 2 rows, holding fichas 0 to 5, and 2 fichas give 0 full
                                        ' rows. z indexes the FICHANM rows across this loop and
                                        ' the remainder loop after it, so it must not be reset
                                        ' between them.
                                        Dim FC As Integer = Int(NumFichas / ColunasQT)

                                        ' Each full row is a pair of table rows. TR31 holds, per
                                        ' ficha, an operator cell and a finish-date cell, two
                                        ' columns of ColunasWidth each. TR41 holds one answers
                                        ' cell spanning those two columns. Both rows are added
                                        ' only after the inner loop ends, so their slots line up
                                        ' column by column.
                                        For k = 1 To FC
                                            ' Both rows are created new for each full row of
                                            ' fichas, so each holds exactly ColunasQT slots from
                                            ' this pass.
                                            Dim TR31 = New TableRow
                                            Dim TR41 = New TableRow
                                            ' t runs over the three slots 0, 1 and 2, and z
                                            ' advances once per slot, so the second full row
                                            ' starts at ficha 3.
                                            For t = 0 To ColunasQT - 1

                                                'Tabela 1
                                                Dim TC31 = New TableCell
                                                ' TC41 is the finish-date cell and goes into TR31
                                                ' beside the operator cell, not into TR41.
                                                Dim TC41 = New TableCell
                                                ' The operator cell takes the left border and the
                                                ' date cell the right one, so each pair of cells
                                                ' looks like one boxed slot.
                                                TC31.Text = "<font face=arial size=1>OP:&nbsp;&nbsp;" & _
                                                Server.HtmlEncode(ds.Tables("FICHANM").Rows(z)("OperadorNM").ToString()) & "</font>"
                                                TC31.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                                                TC31.Style.Add("BORDER-LEFT", "#f1d4a3 2px solid")
                                                TC31.Style.Add("HEIGHT", "18px")
                                                TC31.Style.Add("Width", ColunasWidth)
                                                TC41.Text = "<font face=arial size=1>" & _
                                                ds.Tables("FICHANM").Rows(z)("QuestFinalizaDT").ToString() & "</font>"
                                                TC41.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                                                TC41.Style.Add("BORDER-RIGHT", "#f1d4a3 2px solid")
                                                TC41.Style.Add("HEIGHT", "18px")
                                                TC41.Style.Add("Width", ColunasWidth)
                                                TR31.Cells.Add(TC31)
                                                TR31.Cells.Add(TC41)
                                                TR31.Style.Add("HEIGHT", "18px")

                                                ' The left join keeps answers whose AlternativaID
                                                ' has no Quest_Alternativa row. For those, the
                                                ' stored PERGUNTATX text is shown instead of an
                                                ' alternative description. DISTINCT on the id and
                                                ' text drops repeated rows of the same answer. The
                                                ' filter narrows to one victim, one environment (j +
                                                ' 1), one ficha and one question.
                                                strSQL = "Select distinct QuestionarioRespostas.AlternativaID, " &
                                                 "'AlternativaDS' = case when Quest_Alternativa.AlternativaDS is null then QuestionarioRespostas.PERGUNTATX " &
                                                 "else Quest_Alternativa.AlternativaDS end " &
                                                 "from QuestionarioRespostas left join Quest_Alternativa on(QuestionarioRespostas.AlternativaID=Quest_Alternativa.AlternativaID) where QuestionarioRespostas.OcorrenciaID =" & Ocorrencia & _
                                                 " and QuestionarioRespostas.VitimaID=" + ds.Tables("VITIMAS").Rows(i)("VITIMAID").ToString() & _
                                                " and QuestionarioRespostas.TPAMBIENTEID=" + (j + 1).ToString() & _
                                                 " and QuestionarioRespostas.FichaNM=" + ds.Tables("FICHANM").Rows(z)("FichaNM").ToString() & _
                                                " and QuestionarioRespostas.PerguntaID=" + ds.Tables("PERGUNTAID").Rows(l)("PERGUNTAID").ToString() & _
                                                 " order by QuestionarioRespostas.AlternativaID asc"
                                                ' The SQL is rebuilt per slot with the FichaNM of
                                                ' row z, so each answers cell holds only that
                                                ' ficha's answers.
                                                objCmd.SelectCommand.CommandText = strSQL
                                                objCmd.SelectCommand.Connection = objConn
                                                ' Filled per ficha and cleared below after the cell
                                                ' is built.
                                                objCmd.Fill(ds, "AlternativaID")

                                                If ds.Tables("AlternativaID").Rows.Count <> 0 Then
                                                    ' Pega Todas as perguntas e organiza. 
                                                    Dim TC52 = New TableCell
                                                    'AQUI VAI O FOR
                                                    Dim colorsstripes As Integer = 0
                                                    ' m counts from 0, so the numbering shown starts at
                                                    ' 1.
                                                    For m = 0 To ds.Tables("ALTERNATIVAID").Rows.Count - 1
                                                        ' Builds a numbered list inside one cell: three
                                                        ' answers render as '1 - ...', '2 - ...', '3 - ...',
                                                        ' each followed by <br>. Each answer text is
                                                        ' HTML-encoded; the markup around it is not.
                                                        TC52.Text = TC52.Text + "<font face=arial size=1>" & m + 1 & " - " + Server.HtmlEncode(ds.Tables("ALTERNATIVAID").Rows(m)("ALTERNATIVADS").ToString()) & "</font><br>"
                                                        If colorsstripes = 0 Then
                                                            TC52.Style.Add("BACKGROUND-COLOR", "white")
                                                            colorsstripes = 1
                                                        Else
                                                            TC52.Style.Add("BACKGROUND-COLOR", "white")
                                                            colorsstripes = 0
                                                        End If
                                                    Next
                                                    ' The answers cell has both borders because it spans
                                                    ' the operator and date columns of the slot above
                                                    ' it.
                                                    TC52.Style.Add("BORDER-LEFT", "#f1d4a3 2px solid")
                                                    TC52.Style.Add("BORDER-RIGHT", "#f1d4a3 2px solid")
                                                    TC52.Style.Add("HEIGHT", "18px")
                                                    ' ColumnSpan 2 lines the answers cell up under its
                                                    ' operator and date cells in TR31.
                                                    TC52.ColumnSpan = 2
                                                    ' Uses ColunasWidth2, 33%, which covers the two 16%
                                                    ' header cells of the slot above.
                                                    TC52.Style.Add("WIDTH", ColunasWidth2)
                                                    ' A ficha with no answers adds nothing to TR41,
                                                    ' while its two header cells are already in TR31.
                                                    ' The answers row then has fewer cells than the
                                                    ' header row above it.
                                                    TR41.Cells.Add(TC52)
                                                    TR41.Style.Add("HEIGHT", "18px")
                                                    '---
                                                End If
                                                ' Clears the answers before the next ficha. Without
                                                ' it the next Fill would append its rows to these,
                                                ' and the following ficha's numbered list would
                                                ' begin with this ficha's answers.
                                                ds.Tables("AlternativaID").Clear()

                                                'Fim Perguntas

                                                z = z + 1
                                            Next
                                            ' The header row goes in before its answers row, so
                                            ' each full row of fichas reads operator and date
                                            ' first, then the answers below.
                                            TB5.Rows.Add(TR31)
                                            TB5.Rows.Add(TR41)
                                            'Fim Linha Fichas
                                        Next

                                        'IMPAR  - Aqui preenche com branco os espaços das fichas, quando for ímpar
                                        Dim TR121 As New TableRow
                                        ' TR121 and TR131 are shared by the remainder loop and the
                                        ' padding loop that follows, so real slots and blank slots
                                        ' sit in the same pair of rows.
                                        Dim TR131 As New TableRow
                                        ' Remainder slots. Mod binds tighter than subtraction, so
                                        ' the bound is (NumFichas Mod ColunasQT) - 1. With 7
                                        ' fichas, 7 Mod 3 = 1 gives one pass, which places ficha 6
                                        ' at z = 6. With a multiple of 3 this loop runs zero
                                        ' times.
                                        For t = 0 To NumFichas Mod ColunasQT - 1
                                            ' The cells are built like the full-row cells:
                                            ' operator with the left border, finish date with the
                                            ' right border, each ColunasWidth wide.
                                            Dim TC121 As New TableCell
                                            Dim TC131 As New TableCell
                                            TC121.Text = "<font face=arial size=1>OP:&nbsp;&nbsp;" & _
                                            Server.HtmlEncode(ds.Tables("FICHANM").Rows(z)("OperadorNM").ToString()) & "</font>"
                                            TC121.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                                            TC121.Style.Add("BORDER-LEFT", "#f1d4a3 2px solid")
                                            TC121.Style.Add("HEIGHT", "18px")
                                            TC121.Style.Add("Width", ColunasWidth)
                                            TC131.Text = "<font face=arial size=1>" & _
                                            ds.Tables("FICHANM").Rows(z)("QuestFinalizaDT").ToString() & "</font>"
                                            TC131.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                                            TC131.Style.Add("BORDER-RIGHT", "#f1d4a3 2px solid")
                                            TC131.Style.Add("HEIGHT", "18px")
                                            TC131.Style.Add("Width", ColunasWidth)
                                            TR121.Cells.Add(TC121)
                                            TR121.Cells.Add(TC131)
                                            TR121.Style.Add("HEIGHT", "18px")

                                            ' The same answers query as in the full rows, for the
                                            ' ficha at index z.
                                            strSQL = "Select distinct QuestionarioRespostas.AlternativaID, " &
                                             "'AlternativaDS' = case when Quest_Alternativa.AlternativaDS is null then QuestionarioRespostas.PERGUNTATX " &
                                             "else Quest_Alternativa.AlternativaDS end " &
                                             "from QuestionarioRespostas left join Quest_Alternativa on(QuestionarioRespostas.AlternativaID=Quest_Alternativa.AlternativaID) where QuestionarioRespostas.OcorrenciaID =" & Ocorrencia & _
                                                 " and QuestionarioRespostas.VitimaID=" + ds.Tables("VITIMAS").Rows(i)("VITIMAID").ToString() & _
                                                " and QuestionarioRespostas.TPAMBIENTEID=" + (j + 1).ToString() & _
                                                 " and QuestionarioRespostas.FichaNM=" + ds.Tables("FICHANM").Rows(z)("FichaNM").ToString() & _
                                                " and QuestionarioRespostas.PerguntaID=" + ds.Tables("PERGUNTAID").Rows(l)("PERGUNTAID").ToString() & _
                                                 " order by QuestionarioRespostas.AlternativaID asc"
                                            objCmd.SelectCommand.CommandText = strSQL
                                            objCmd.SelectCommand.Connection = objConn
                                            objCmd.Fill(ds, "AlternativaID")

                                            ' With no answers for this ficha, TR131 gets no cell
                                            ' for it.
                                            If ds.Tables("AlternativaID").Rows.Count <> 0 Then
                                                ' Pega Todas as perguntas e organiza. 
                                                Dim TC151 = New TableCell
                                                'AQUI VAI O FOR
                                                Dim colorsstripes As Integer = 0
                                                For m = 0 To ds.Tables("ALTERNATIVAID").Rows.Count - 1
                                                    ' Builds the same numbered list as in the full rows,
                                                    ' with each answer encoded.
                                                    TC151.Text = TC151.Text + "<font face=arial size=1>" & m + 1 & " - " + Server.HtmlEncode(ds.Tables("ALTERNATIVAID").Rows(m)("ALTERNATIVADS").ToString()) & "</font><br>"
                                                    If colorsstripes = 0 Then
                                                        TC151.Style.Add("BACKGROUND-COLOR", "white")
                                                        colorsstripes = 1
                                                    Else
                                                        TC151.Style.Add("BACKGROUND-COLOR", "white")
                                                        colorsstripes = 0
                                                    End If
                                                Next
                                                TC151.Style.Add("BORDER-LEFT", "#f1d4a3 2px solid")
                                                TC151.Style.Add("BORDER-RIGHT", "#f1d4a3 2px solid")
                                                TC151.Style.Add("HEIGHT", "18px")
                                                TC151.ColumnSpan = 2
                                                TC151.Style.Add("WIDTH", ColunasWidth2)
                                                ' The answers cell spans two columns, as in the full
                                                ' rows.
                                                TR131.Cells.Add(TC151)
                                                TR131.Style.Add("HEIGHT", "18px")
                                            End If
                                            ' Cleared per ficha so the next ficha's list does not
                                            ' start with these answers.
                                            ds.Tables("AlternativaID").Clear()

                                            'Fim Perguntas

                                            z = z + 1
                                        Next

                                        'IMPARES - Nesde o começo, para completar  a linha, ate o numero de colunas.
                                        For t = 0 To ColunasQT - (NumFichas Mod ColunasQT) - 1
                                            ' The padding fills out the partial row. With 7 fichas
                                            ' the bound is 3 - 1 - 1 = 1, so two blank slots
                                            ' follow ficha 6 and the last row has three slots,
                                            ' like the full rows.
                                            Dim TC141 As New TableCell
                                            Dim TC152 As New TableCell
                                            TC141.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                                            TC141.Style.Add("BORDER-LEFT", "#f1d4a3 2px solid")
                                            TC141.Style.Add("HEIGHT", "18px")
                                            TC141.Text = "&nbsp;"
                                            TC141.Style.Add("Width", ColunasWidth)
                                            TC152.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                                            TC152.Style.Add("BORDER-RIGHT", "#f1d4a3 2px solid")
                                            TC152.Style.Add("HEIGHT", "18px")
                                            TC152.Text = "&nbsp;"
                                            TC152.Style.Add("Width", ColunasWidth)
                                            TR121.Cells.Add(TC141)
                                            TR121.Cells.Add(TC152)
                                            TR121.Style.Add("HEIGHT", "18px")

                                            'Perguntas 1ª Alternativa
                                            Dim t1 As Integer = 0
                                            ' A blank answers cell spanning two columns goes under
                                            ' each blank header pair, so TR131 keeps the same
                                            ' column layout as TR121.
                                            Dim TC17 = New TableCell
                                            '---

                                            If t1 = 0 Then

                                                TC17.Style.Add("BACKGROUND-COLOR", "white")
                                            Else
                                                TC17.Style.Add("BACKGROUND-COLOR", "white")
                                            End If
                                            TC17.Style.Add("HEIGHT", "18px")
                                            TC17.ColumnSpan = 2
                                            TC17.Style.Add("WIDTH", ColunasWidth2)
                                            TC17.Style.Add("BORDER-LEFT", "#f1d4a3 2px solid")
                                            TC17.Style.Add("BORDER-RIGHT", "#f1d4a3 2px solid")
                                            TC17.Text = "&nbsp;"
                                            TR131.Cells.Add(TC17)
                                            TR131.Style.Add("HEIGHT", "18px")
                                            '---

                                            'Fim Perguntas

                                            z = z + 1
                                        Next
                                        ' The partial-row pair is added after the full rows, so
                                        ' the remainder fichas appear last in their environment.
                                        TB5.Rows.Add(TR121)
                                        TB5.Rows.Add(TR131)

                                        '---
                                        'Fim Tr1
                                        '---
                                    End If
                                    ' Cleared per environment, so the next TPAMBIENTEID starts
                                    ' with no fichas.
                                    ds.Tables("FICHANM").Clear()
                                Next
                            Next
                        End If
                        ' Cleared per victim. The table is only filled when the victim has
                        ' answers, so it is cleared only on that path.
                        ds.Tables("PerguntaID").Clear()
                    Else
                        ' A victim with no questionnaire answers gets a single message row in TB5
                        ' and no question or environment rows.
                        Dim TC101 = New TableCell
                        Dim TR101 = New TableRow
                        TC101.Text = "<font face=arial size=1>Vítima sem Avaliação Preenchida.</font>"
                        TC101.Style.Add("HEIGHT", "18px")
                        TC101.Style.Add("text-Align", "Center")
                        TC101.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                        TR101.Cells.Add(TC101)
                        TR101.Style.Add("HEIGHT", "18px")
                        TB5.Rows.Add(TR101)
                    End If

                    ' Cleared for every victim, whether or not it had rows.
                    ds.Tables("VITIMAS_Avaliacao").Clear()

                    '*********************Final da Avaliação*********************



                    Dim TR50 = New TableRow
                    ' TB5 is added to the controls of one cell, and that cell's row goes into TB1.
                    ' This nests the assessment table inside the victim block.
                    Dim TC50 = New TableCell
                    TB5.Style.Add("Width", "100%")
                    TC50.Controls.Add(TB5)
                    TC50.Style.Add("Width", "100%")
                    TR50.Controls.Add(TC50)
                    TB1.Rows.Add(TR50)



                    'AVALIACAO_N_E
                    Dim TBAVALIACAO_N_E = New Table
                    ' The unstructured-assessment section is built as its own table and nested
                    ' into TB1 the same way as TB5.
                    Dim TR_AVALIACAO_N_E = New TableRow
                    Dim TC_AVALIACAO_N_E = New TableCell
                    TC_AVALIACAO_N_E.Text = "<Font face=arial size=2><b>AVALIAÇÃO NÃO ESTRUTURADA</b></font>"
                    TC_AVALIACAO_N_E.Style.Add("text-align", "center")
                    TC_AVALIACAO_N_E.Style.Add("BACKGROUND-COLOR", "#f5deb3") 'cor fundo
                    TC_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                    TC_AVALIACAO_N_E.ColumnSpan = 4
                    TR_AVALIACAO_N_E.Cells.Add(TC_AVALIACAO_N_E)
                    TR_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                    TBAVALIACAO_N_E.Rows.Add(TR_AVALIACAO_N_E)
                    TR_AVALIACAO_N_E.Dispose()
                    TC_AVALIACAO_N_E.Dispose()

                    ' The inner joins drop assessments whose victim or operator row is missing.
                    ' Rows are sorted newest first. The VITIMAid key in the sort is the same for
                    ' every row, since the filter fixes one victim.
                    strSQL = "SELECT  " & _
                        "OAI.DTHR AS DATA, " & _
                        " VT.VITIMANM, " & _
                        " OD.OPERADORNM, " & _
                        " OD.PROFISIONALTP, " & _
                        " OAI.AVALICAO " & _
                        " FROM " & _
                        " OCORRENCIA_AVALIACAO_INICIAL OAI " & _
                        " INNER Join " & _
                        " VITIMAS VT ON " & _
                        " (OAI.VITIMAID = VT.VITIMAID) " & _
                        " INNER Join " & _
                        " OPERADORESDADOS OD ON " & _
                        " (OAI.OPERADORID = OD.OPERADORID) where " & _
                        "	OAI.OcorrenciaID =" & Ocorrencia & " " & _
                        "	and VT.VitimaID = " & ds.Tables("VITIMAS").Rows(i)("VitimaID").ToString() & " " & _
                        "order by " & _
                        "	VT.VITIMAid desc, OAI.dthr desc "

                    ' The query selects by this occurrence and victim, and its rows are read by
                    ' index q below.
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' Filled per victim. Each branch below ends by nesting TBAVALIACAO_N_E into
                    ' TB1.
                    objCmd.Fill(ds, "AVALIACAO_N_E")
                    ' Adds a header row, then one row per assessment with operator, text and
                    ' date/time.
                    If ds.Tables("AVALIACAO_N_E").Rows.Count > 0 Then

                        ' The header cells OPERADOR, AVALIAÇÃO and DATA/HORA are created one after
                        ' another with the same #fff3d5 background.
                        TR_AVALIACAO_N_E = New TableRow
                        TR_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                        TC_AVALIACAO_N_E = New TableCell
                        TC_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                        TC_AVALIACAO_N_E.Style.Add("text-Align", "Center")
                        TC_AVALIACAO_N_E.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_AVALIACAO_N_E.Text = "<font face=arial size=1>&nbsp;OPERADOR</font>"
                        TR_AVALIACAO_N_E.Cells.Add(TC_AVALIACAO_N_E)
                        TBAVALIACAO_N_E.Rows.Add(TR_AVALIACAO_N_E)

                        TC_AVALIACAO_N_E = New TableCell
                        TC_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                        TC_AVALIACAO_N_E.Style.Add("text-Align", "Center")
                        TC_AVALIACAO_N_E.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_AVALIACAO_N_E.Text = "<font face=arial size=1>&nbsp;AVALIAÇÃO</font>"
                        TR_AVALIACAO_N_E.Cells.Add(TC_AVALIACAO_N_E)
                        TBAVALIACAO_N_E.Rows.Add(TR_AVALIACAO_N_E)

                        TC_AVALIACAO_N_E = New TableCell
                        TC_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                        TC_AVALIACAO_N_E.Style.Add("text-Align", "Center")
                        TC_AVALIACAO_N_E.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_AVALIACAO_N_E.Text = "<font face=arial size=1>&nbsp;DATA/HORA</font>"
                        TR_AVALIACAO_N_E.Cells.Add(TC_AVALIACAO_N_E)
                        TBAVALIACAO_N_E.Rows.Add(TR_AVALIACAO_N_E)

                        TR_AVALIACAO_N_E.Dispose()
                        TC_AVALIACAO_N_E.Dispose()

                        Dim q As Integer = 0
                        ' One data row per assessment, in the order of the query: newest date/time
                        ' first.
                        For q = 0 To ds.Tables("AVALIACAO_N_E").Rows.Count - 1
                            TR_AVALIACAO_N_E = New TableRow
                            TR_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                            TC_AVALIACAO_N_E = New TableCell
                            TC_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                            TC_AVALIACAO_N_E.Style.Add("text-Align", "Center")
                            TC_AVALIACAO_N_E.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The operator name is encoded into the first cell.
                            TC_AVALIACAO_N_E.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("AVALIACAO_N_E").Rows(q)("OPERADORNM").ToString()) + "</font>"
                            TR_AVALIACAO_N_E.Cells.Add(TC_AVALIACAO_N_E)
                            TBAVALIACAO_N_E.Rows.Add(TR_AVALIACAO_N_E)

                            TC_AVALIACAO_N_E = New TableCell
                            TC_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                            TC_AVALIACAO_N_E.Style.Add("text-Align", "Center")
                            TC_AVALIACAO_N_E.Style.Add("BACKGROUND-COLOR", "#ffffe6")

                            ' The free text is HTML-encoded and allowed to wrap.
                            TC_AVALIACAO_N_E.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("AVALIACAO_N_E").Rows(q)("AVALICAO").ToString()) + "</font>"
                            TC_AVALIACAO_N_E.Wrap = True
                            TR_AVALIACAO_N_E.Cells.Add(TC_AVALIACAO_N_E)
                            TBAVALIACAO_N_E.Rows.Add(TR_AVALIACAO_N_E)

                            TC_AVALIACAO_N_E = New TableCell
                            TC_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                            TC_AVALIACAO_N_E.Style.Add("text-Align", "Center")
                            TC_AVALIACAO_N_E.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The date is printed with ToString, following the server's culture.
                            TC_AVALIACAO_N_E.Text = "<font face=arial size=1>" + ds.Tables("AVALIACAO_N_E").Rows(q)("DATA").ToString() + "</font>"
                            TR_AVALIACAO_N_E.Cells.Add(TC_AVALIACAO_N_E)
                            TBAVALIACAO_N_E.Rows.Add(TR_AVALIACAO_N_E)

                            TR_AVALIACAO_N_E.Dispose()
                            TC_AVALIACAO_N_E.Dispose()
                        Next

                        ' Cleared on this branch after the rows are built. The empty branch has no
                        ' rows to clear.
                        ds.Tables("AVALIACAO_N_E").Clear()

                        ' The nested table is set to 100% width inside a cell that is also 100%
                        ' wide, so it fills the victim block.
                        Dim TR16 = New TableRow
                        Dim TC16 = New TableCell
                        TBAVALIACAO_N_E.Style.Add("Width", "100%")
                        TC16.Controls.Add(TBAVALIACAO_N_E)
                        TC16.Style.Add("Width", "100%")
                        TC16.Controls.Add(TBAVALIACAO_N_E)
                        TR16.Controls.Add(TC16)
                        TB1.Rows.Add(TR16)

                        TR16.Dispose()
                        TC16.Dispose()
                        TR_AVALIACAO_N_E.Dispose()
                        TC_AVALIACAO_N_E.Dispose()
                    Else
                        ' With no assessments, the section table holds its heading and a single
                        ' message row.
                        TR_AVALIACAO_N_E = New TableRow
                        TC_AVALIACAO_N_E = New TableCell
                        TC_AVALIACAO_N_E.Text = "<font face=arial size=1>Vítima sem Avaliação Não Estruturada.</font>"
                        TC_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                        TC_AVALIACAO_N_E.Style.Add("text-Align", "Center")
                        TC_AVALIACAO_N_E.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                        TR_AVALIACAO_N_E.Cells.Add(TC_AVALIACAO_N_E)
                        TR_AVALIACAO_N_E.Style.Add("HEIGHT", "18px")
                        TBAVALIACAO_N_E.Rows.Add(TR_AVALIACAO_N_E)

                        Dim TR16 = New TableRow
                        Dim TC16 = New TableCell
                        TBAVALIACAO_N_E.Style.Add("Width", "100%")
                        TC16.Controls.Add(TBAVALIACAO_N_E)
                        TC16.Style.Add("Width", "100%")
                        TC16.Controls.Add(TBAVALIACAO_N_E)
                        TR16.Controls.Add(TC16)
                        TB1.Rows.Add(TR16)


                        TR16.Dispose()
                        TC16.Dispose()
                        TR_AVALIACAO_N_E.Dispose()
                        TC_AVALIACAO_N_E.Dispose()
                    End If
                    'END - AVALIACAO_N_E

                    'DECISAO TECNICA
                    Dim TB_DECISAO_TEC = New Table
                    ' The technical-decision section is another nested table, with one data row
                    ' per decision.
                    Dim TR_DECISAO_TEC = New TableRow
                    Dim TC_DECISAO_TEC = New TableCell
                    TC_DECISAO_TEC.Text = "<Font face=arial size=2><b>DECISÃO TÉCNICA</b></font>"
                    TC_DECISAO_TEC.Style.Add("text-align", "center")
                    TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#f5deb3") 'cor fundo
                    TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                    TC_DECISAO_TEC.ColumnSpan = 6
                    TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                    TR_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                    TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                    TR_DECISAO_TEC.Dispose()
                    TC_DECISAO_TEC.Dispose()

                    ' STATUS <> 'A' also excludes rows whose STATUS is NULL, because a comparison
                    ' with NULL is never true. The left joins keep a decision whose transport,
                    ' destination or intercurrence code has no description; those columns come
                    ' back NULL and render as empty cells. DECISAOID DESC puts the latest decision
                    ' first.
                    strSQL = "SELECT " & _
                                    "HDG.DECISAOID, " & _
                                    "HDG.OCORRENCIAID, " & _
                                    "HDG.VITIMAID, " & _
                                    "(SELECT VITIMANM FROM VITIMAS WHERE VITIMAID = HDG.VITIMAID) AS VITIMANM, " & _
                                    "HDG.DECISAO_GESTORAID, " & _
                                    "(SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = HDG.OPERADORID_DECISAO_GESTORAID) AS OPERADOR_DECISAO, " & _
                                    "HDG.DTHR_DECISAO_GESTORAID, " & _
                                    "HDG.DESTINOID, " & _
                                    "(SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = HDG.OPERADORID_DESTINOID) AS OPERADOR_DESTINO, " & _
                                    "HDG.DTHR_DESTINOID, " & _
                                    "HDG.INTERCORRENCIAID, " & _
                                    "(SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = HDG.OPERADORID_INTERCORRENCIAID) AS OPERADOR_INTERCORRENCIA, " & _
                                    "HDG.DTHR_INTERCORRENCIAID, " & _
                                    "HDG.OBSERVACAO, " & _
                                    "HDG.STATUS, " & _
                                    "TD.TRANSPORTEDS AS TRANSPORTE, " & _
                                    "UD.UNIDADEDS AS DESTINO, " & _
                                    "IT.INTERCORRENCIADS AS INTERCORRENCIA " & _
                                    "FROM HISTORICO_DECISAO_GESTORA HDG " & _
                                    "LEFT JOIN INTERCORRENCIAS IT ON(IT.INTERCORRENCIAID=HDG.INTERCORRENCIAID) " & _
                                    "LEFT JOIN UNIDADESDESTINO UD ON (UD.UNIDADECOD=HDG.DESTINOID) " & _
                                    "LEFT JOIN TRANSPORTEDS TD ON (TD.TRANSPORTEID=HDG.DECISAO_GESTORAID) " & _
                                    "WHERE HDG.OCORRENCIAID = " & Ocorrencia & " " & _
                                    "AND HDG.VITIMAID = " & ds.Tables("VITIMAS").Rows(i)("VitimaID").ToString() & " " & _
                                    "AND HDG.STATUS <> 'A' " & _
                                    "ORDER BY HDG.VITIMAID, HDG.DECISAOID DESC, HDG.STATUS "
                    ' Operator names come from scalar subqueries, so an operator id without an
                    ' OPERADORESDADOS row yields NULL and an empty name inside the parentheses.
                    ' The transport description is joined on DECISAO_GESTORAID, so that id is
                    ' matched against TRANSPORTEID.
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' Filled per victim and cleared on the rows branch after the loop.
                    objCmd.Fill(ds, "DECISAO_TECNICA")
                    If ds.Tables("DECISAO_TECNICA").Rows.Count > 0 Then

                        ' The header names five columns: decision, destination, intercurrence,
                        ' observation and status.
                        TR_DECISAO_TEC = New TableRow
                        TR_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                        TC_DECISAO_TEC = New TableCell
                        TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                        TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                        TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_DECISAO_TEC.Text = "<font face=arial size=1>&nbsp;DECISÃO TÉCNICA</font>"
                        TC_DECISAO_TEC.Wrap = True
                        TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)

                        TC_DECISAO_TEC = New TableCell
                        TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                        TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                        TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_DECISAO_TEC.Text = "<font face=arial size=1>&nbsp;DESTINO</font>"
                        TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                        TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                        TC_DECISAO_TEC = New TableCell
                        TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                        TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                        TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_DECISAO_TEC.Text = "<font face=arial size=1>&nbsp;INTERCORRÊNCIA</font>"
                        TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                        TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                        TC_DECISAO_TEC = New TableCell
                        TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                        TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                        TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_DECISAO_TEC.Text = "<font face=arial size=1>&nbsp;OBS.</font>"
                        TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                        TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                        TC_DECISAO_TEC = New TableCell
                        TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                        TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                        TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_DECISAO_TEC.Text = "<font face=arial size=1>&nbsp;SIT.</font>"
                        TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                        TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                        TR_DECISAO_TEC.Dispose()
                        TC_DECISAO_TEC.Dispose()

                        Dim q As Integer = 0
                        ' Rows follow the query order, so the decision with the highest DECISAOID
                        ' comes first.
                        For q = 0 To ds.Tables("DECISAO_TECNICA").Rows.Count - 1
                            TR_DECISAO_TEC = New TableRow
                            TR_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                            TC_DECISAO_TEC = New TableCell
                            TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                            TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                            TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' Operator and timestamp are shown only together with a transport
                            ' description. Without one the cell is empty, even when
                            ' DTHR_DECISAO_GESTORAID holds a value. The destination and
                            ' intercurrence cells below follow the same rule.
                            If ds.Tables("DECISAO_TECNICA").Rows(q)("TRANSPORTE").ToString() <> "" Then
                                ' A transport entry prints as three lines, such as 'Ambulância',
                                ' '(Operador)' and '(timestamp)'. The name and operator are
                                ' encoded, and the timestamp uses ToString.
                                TC_DECISAO_TEC.Text = "<font face=arial size=1>&nbsp;" + _
                                Server.HtmlEncode(ds.Tables("DECISAO_TECNICA").Rows(q)("TRANSPORTE").ToString()) + "<BR>(" + _
                                Server.HtmlEncode(ds.Tables("DECISAO_TECNICA").Rows(q)("OPERADOR_DECISAO").ToString()) + ")<BR>(" + _
                                ds.Tables("DECISAO_TECNICA").Rows(q)("DTHR_DECISAO_GESTORAID").ToString() + ")</font>"
                            Else
                                ' In this branch TRANSPORTE is empty, so the cell holds only the
                                ' font markup and the leading &nbsp;.
                                TC_DECISAO_TEC.Text = "<font face=arial size=1>&nbsp;" + ds.Tables("DECISAO_TECNICA").Rows(q)("TRANSPORTE").ToString() + "</font>"
                            End If

                            TC_DECISAO_TEC.Wrap = True
                            TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)

                            TC_DECISAO_TEC = New TableCell
                            TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                            TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                            TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The destination follows the same rule: description, operator and
                            ' DTHR_DESTINOID together, or an empty cell.
                            If ds.Tables("DECISAO_TECNICA").Rows(q)("DESTINO").ToString() <> "" Then
                                TC_DECISAO_TEC.Text = "<font face=arial size=1>" + _
                                Server.HtmlEncode(ds.Tables("DECISAO_TECNICA").Rows(q)("DESTINO").ToString()) + "<BR>(" + _
                                Server.HtmlEncode(ds.Tables("DECISAO_TECNICA").Rows(q)("OPERADOR_DESTINO").ToString()) + ")<BR>(" + _
                                ds.Tables("DECISAO_TECNICA").Rows(q)("DTHR_DESTINOID").ToString() + ")</font>"
                            Else
                                TC_DECISAO_TEC.Text = "<font face=arial size=1>" + ds.Tables("DECISAO_TECNICA").Rows(q)("DESTINO").ToString() + "</font>"
                            End If

                            TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                            TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                            TC_DECISAO_TEC = New TableCell
                            TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                            TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                            TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The intercurrence is shown with its operator and timestamp only when
                            ' its description is present.
                            If ds.Tables("DECISAO_TECNICA").Rows(q)("INTERCORRENCIA").ToString() <> "" Then
                                TC_DECISAO_TEC.Text = "<font face=arial size=1>" + _
                                Server.HtmlEncode(ds.Tables("DECISAO_TECNICA").Rows(q)("INTERCORRENCIA").ToString()) + "<BR>(" + _
                                Server.HtmlEncode(ds.Tables("DECISAO_TECNICA").Rows(q)("OPERADOR_INTERCORRENCIA").ToString()) + ")<BR>(" + _
                                ds.Tables("DECISAO_TECNICA").Rows(q)("DTHR_INTERCORRENCIAID").ToString() + ")</font>"
                            Else
                                TC_DECISAO_TEC.Text = "<font face=arial size=1>" + ds.Tables("DECISAO_TECNICA").Rows(q)("INTERCORRENCIA").ToString() + "</font>"
                            End If

                            TC_DECISAO_TEC.Wrap = True
                            TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                            TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                            TC_DECISAO_TEC = New TableCell
                            TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                            TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                            TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The observation is printed encoded, whether or not it is empty.
                            TC_DECISAO_TEC.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("DECISAO_TECNICA").Rows(q)("OBSERVACAO").ToString()) + "</font>"
                            TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                            TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                            TC_DECISAO_TEC = New TableCell
                            TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                            TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                            TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' Shows the raw STATUS code. Rows with 'A' never reach this point,
                            ' because the WHERE clause excludes them.
                            TC_DECISAO_TEC.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("DECISAO_TECNICA").Rows(q)("STATUS").ToString()) + "</font>"
                            TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                            TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                            TR_DECISAO_TEC.Dispose()
                            TC_DECISAO_TEC.Dispose()
                        Next

                        ' Cleared before the next victim's Fill into DECISAO_TECNICA.
                        ds.Tables("DECISAO_TECNICA").Clear()

                        ' The decision table is nested into TB1 at full width, like the other
                        ' sections.
                        Dim TR17 = New TableRow
                        Dim TC17 = New TableCell
                        TB_DECISAO_TEC.Style.Add("Width", "100%")
                        TC17.Controls.Add(TB_DECISAO_TEC)
                        TC17.Style.Add("Width", "100%")
                        TC17.Controls.Add(TB_DECISAO_TEC)
                        TR17.Controls.Add(TC17)
                        TB1.Rows.Add(TR17)

                        TR17.Dispose()
                        TC17.Dispose()
                        TR_DECISAO_TEC.Dispose()
                        TC_DECISAO_TEC.Dispose()
                    Else

                        ' With no decisions, the section shows a single message row under its
                        ' heading.
                        TR_DECISAO_TEC = New TableRow
                        TC_DECISAO_TEC = New TableCell
                        TC_DECISAO_TEC.Text = "<font face=arial size=1>Vítima sem Decisão Gestora.</font>"
                        TC_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                        TC_DECISAO_TEC.Style.Add("text-Align", "Center")
                        TC_DECISAO_TEC.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                        TR_DECISAO_TEC.Cells.Add(TC_DECISAO_TEC)
                        TR_DECISAO_TEC.Style.Add("HEIGHT", "18px")
                        TB_DECISAO_TEC.Rows.Add(TR_DECISAO_TEC)

                        Dim TR17 = New TableRow
                        Dim TC17 = New TableCell
                        TB_DECISAO_TEC.Style.Add("Width", "100%")
                        TC17.Controls.Add(TB_DECISAO_TEC)
                        TC17.Style.Add("Width", "100%")
                        TC17.Controls.Add(TB_DECISAO_TEC)
                        TR17.Controls.Add(TC17)
                        TB1.Rows.Add(TR17)

                        TR17.Dispose()
                        TC17.Dispose()
                        TR_DECISAO_TEC.Dispose()
                        TC_DECISAO_TEC.Dispose()

                    End If
                    'END - DECISAO TECNICA

                    'CONDUTA
                    Dim TB_CONDUTA = New Table
                    ' The conduct section is a nested table with one row per HISTORICO_CONDUTA
                    ' entry.
                    Dim TR_CONDUTA = New TableRow
                    Dim TC_CONDUTA = New TableCell
                    TC_CONDUTA.Text = "<Font face=arial size=2><b>CONDUTA</b></font>"
                    TC_CONDUTA.Style.Add("text-align", "center")
                    TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#f5deb3") 'cor fundo
                    TC_CONDUTA.Style.Add("HEIGHT", "18px")
                    TC_CONDUTA.ColumnSpan = 6
                    TR_CONDUTA.Cells.Add(TC_CONDUTA)
                    TR_CONDUTA.Style.Add("HEIGHT", "18px")
                    TB_CONDUTA.Rows.Add(TR_CONDUTA)

                    TR_CONDUTA.Dispose()
                    TC_CONDUTA.Dispose()

                    ' There is no ORDER BY, so conduct rows come in whatever order the database
                    ' returns them. The left join keeps conducts with no vehicle; VEICULODS is
                    ' then empty.
                    strSQL = "SELECT HC.DTHR_CONDUTA, " & _
                               "V.VEICULODS, " & _
                           "HC.OBS_ENFERMAGEM, " & _
                           "HC.OBS_MEDICO " & _
                            "FROM HISTORICO_CONDUTA HC " & _
                            "LEFT JOIN VEICULOS V ON (HC.VEICULOID = V.VEICULOID) " & _
                           "WHERE OCORRENCIAID = " & Ocorrencia & " " & _
                           "AND VITIMAID = " & ds.Tables("VITIMAS").Rows(i)("VitimaID").ToString()

                    ' The query selects conduct rows for this occurrence and victim only.
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' Filled per victim and cleared after the rows are built.
                    objCmd.Fill(ds, "dtCONDUTA")
                    If ds.Tables("dtCONDUTA").Rows.Count > 0 Then

                        ' The header has four columns: date/time, vehicle, nursing notes and
                        ' medical notes.
                        TR_CONDUTA = New TableRow
                        TR_CONDUTA.Style.Add("HEIGHT", "18px")
                        TC_CONDUTA = New TableCell
                        TC_CONDUTA.Style.Add("HEIGHT", "18px")
                        TC_CONDUTA.Style.Add("text-Align", "Center")
                        TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_CONDUTA.Text = "<font face=arial size=1>&nbsp;DATA/HORA</font>"
                        TC_CONDUTA.Wrap = True
                        TR_CONDUTA.Cells.Add(TC_CONDUTA)

                        TC_CONDUTA = New TableCell
                        TC_CONDUTA.Style.Add("HEIGHT", "18px")
                        TC_CONDUTA.Style.Add("text-Align", "Center")
                        TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_CONDUTA.Text = "<font face=arial size=1>&nbsp;VEÍCULO</font>"
                        TR_CONDUTA.Cells.Add(TC_CONDUTA)
                        TB_CONDUTA.Rows.Add(TR_CONDUTA)

                        TC_CONDUTA = New TableCell
                        TC_CONDUTA.Style.Add("HEIGHT", "18px")
                        TC_CONDUTA.Style.Add("text-Align", "Center")
                        TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_CONDUTA.Text = "<font face=arial size=1>&nbsp;OBS. ENFERMAGEM</font>"
                        TR_CONDUTA.Cells.Add(TC_CONDUTA)
                        TB_CONDUTA.Rows.Add(TR_CONDUTA)

                        TC_CONDUTA = New TableCell
                        TC_CONDUTA.Style.Add("HEIGHT", "18px")
                        TC_CONDUTA.Style.Add("text-Align", "Center")
                        TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_CONDUTA.Text = "<font face=arial size=1>&nbsp;OBS.MÉDICA</font>"
                        TR_CONDUTA.Cells.Add(TC_CONDUTA)
                        TB_CONDUTA.Rows.Add(TR_CONDUTA)

                        TR_CONDUTA.Dispose()
                        TC_CONDUTA.Dispose()

                        Dim q As Integer = 0
                        ' One row per conduct, in the order the database returns them.
                        For q = 0 To ds.Tables("dtCONDUTA").Rows.Count - 1
                            TR_CONDUTA = New TableRow
                            TR_CONDUTA.Style.Add("HEIGHT", "18px")
                            TC_CONDUTA = New TableCell
                            TC_CONDUTA.Style.Add("HEIGHT", "18px")
                            TC_CONDUTA.Style.Add("text-Align", "Center")
                            TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The timestamp is printed with ToString, so its format follows the
                            ' server's culture.
                            TC_CONDUTA.Text = "<font face=arial size=1>&nbsp;" + ds.Tables("dtCONDUTA").Rows(q)("DTHR_CONDUTA").ToString() + "</font>"
                            TC_CONDUTA.Wrap = True
                            TR_CONDUTA.Cells.Add(TC_CONDUTA)

                            TC_CONDUTA = New TableCell
                            TC_CONDUTA.Style.Add("HEIGHT", "18px")
                            TC_CONDUTA.Style.Add("text-Align", "Center")
                            TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' VEICULODS is encoded. For a conduct without a vehicle it is empty,
                            ' because of the left join.
                            TC_CONDUTA.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("dtCONDUTA").Rows(q)("VEICULODS").ToString()) + "</font>"
                            TR_CONDUTA.Cells.Add(TC_CONDUTA)
                            TB_CONDUTA.Rows.Add(TR_CONDUTA)

                            TC_CONDUTA = New TableCell
                            TC_CONDUTA.Style.Add("HEIGHT", "18px")
                            TC_CONDUTA.Style.Add("text-Align", "Center")
                            TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' Nursing notes are encoded and allowed to wrap. Medical notes in the
                            ' next cell are encoded as well.
                            TC_CONDUTA.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("dtCONDUTA").Rows(q)("OBS_ENFERMAGEM").ToString()) + "</font>"
                            TC_CONDUTA.Wrap = True
                            TR_CONDUTA.Cells.Add(TC_CONDUTA)
                            TB_CONDUTA.Rows.Add(TR_CONDUTA)

                            TC_CONDUTA = New TableCell
                            TC_CONDUTA.Style.Add("HEIGHT", "18px")
                            TC_CONDUTA.Style.Add("text-Align", "Center")
                            TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            TC_CONDUTA.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("dtCONDUTA").Rows(q)("OBS_MEDICO").ToString()) + "</font>"
                            TR_CONDUTA.Cells.Add(TC_CONDUTA)
                            TB_CONDUTA.Rows.Add(TR_CONDUTA)

                            TR_CONDUTA.Dispose()
                            TC_CONDUTA.Dispose()
                        Next

                        ' Cleared so the next victim's conduct Fill starts from an empty table.
                        ds.Tables("dtCONDUTA").Clear()

                        ' The conduct table is nested into its own TB1 row at full width.
                        Dim TR18 = New TableRow
                        Dim TC18 = New TableCell
                        TB_CONDUTA.Style.Add("Width", "100%")
                        TC18.Controls.Add(TB_CONDUTA)
                        TC18.Style.Add("Width", "100%")
                        TC18.Controls.Add(TB_CONDUTA)
                        TR18.Controls.Add(TC18)
                        TB1.Rows.Add(TR18)

                        TR18.Dispose()
                        TC18.Dispose()
                        TR_CONDUTA.Dispose()
                        TC_CONDUTA.Dispose()
                    Else

                        ' With no conduct rows, a single message row is added under the heading.
                        TR_CONDUTA = New TableRow
                        TC_CONDUTA = New TableCell
                        TC_CONDUTA.Text = "<font face=arial size=1>Vítima sem Decisão Gestora.</font>"
                        TC_CONDUTA.Style.Add("HEIGHT", "18px")
                        TC_CONDUTA.Style.Add("text-Align", "Center")
                        TC_CONDUTA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                        TR_CONDUTA.Cells.Add(TC_CONDUTA)
                        TR_CONDUTA.Style.Add("HEIGHT", "18px")
                        TB_CONDUTA.Rows.Add(TR_CONDUTA)

                        Dim TR18 = New TableRow
                        Dim TC18 = New TableCell
                        TB_CONDUTA.Style.Add("Width", "100%")
                        TC18.Controls.Add(TB_CONDUTA)
                        TC18.Style.Add("Width", "100%")
                        TC18.Controls.Add(TB_CONDUTA)
                        TR18.Controls.Add(TC18)
                        TB1.Rows.Add(TR18)

                        TR18.Dispose()
                        TC18.Dispose()
                        TR_CONDUTA.Dispose()
                        TC_CONDUTA.Dispose()

                    End If
                    '***************
                    'END - CONDUTA

                    'HIPOTESE DIAGNOSTICO
                    Dim TB_HIPOT_DIAG = New Table
                    ' The diagnostic-hypothesis section is a nested table with two cells per row.
                    Dim TR_HIPOT_DIAG = New TableRow
                    Dim TC_HIPOT_DIAG = New TableCell
                    TC_HIPOT_DIAG.Text = "<Font face=arial size=2><b>HIPÓTESE DIAGNOSTICO</b></font>"
                    TC_HIPOT_DIAG.Style.Add("text-align", "center")
                    TC_HIPOT_DIAG.Style.Add("BACKGROUND-COLOR", "#f5deb3") 'cor fundo
                    TC_HIPOT_DIAG.Style.Add("HEIGHT", "18px")
                    ' Two columns: type and description.
                    TC_HIPOT_DIAG.ColumnSpan = 2
                    TR_HIPOT_DIAG.Cells.Add(TC_HIPOT_DIAG)
                    TR_HIPOT_DIAG.Style.Add("HEIGHT", "18px")
                    TB_HIPOT_DIAG.Rows.Add(TR_HIPOT_DIAG)

                    TR_HIPOT_DIAG.Dispose()
                    TC_HIPOT_DIAG.Dispose()

                    ' Only CID codes with RegAtivo = 1 are joined, so a hypothesis whose code is
                    ' inactive or absent from cidx is left out. CID_TP 'I' reads as 'H.P.
                    ' Inicial'. Any other value, including NULL, reads as 'H.P. Final'. Rows sort
                    ' by CID_TP descending, then newest first.
                    strSQL = "select " & _
                        "	cdx.CIDXDS as DESCRICAO," & _
                        " 	'TIPO' = case when oap.CID_TP = 'I' then 'H.P. Inicial' else 'H.P. Final' end," & _
                        " 	oap.dthr as DT" & _
                                " from " & _
                                " 	ocorrencia_avaliacao_paciente_cid oap inner join" & _
                                " 	cidx cdx on" & _
                                " 	(oap.CID = cdx.CIDXCOD" & _
                                " 	 and cdx.RegAtivo = 1)" & _
                        " inner join" & _
                        " 	vitimas vtm on" & _
                        " 	(oap.VITIMAID = vtm.VITIMAID)" & _
                        " where" & _
                        " 	oap.OcorrenciaID =" & Ocorrencia & " " & _
                        "	and vtm.VitimaID = " & ds.Tables("VITIMAS").Rows(i)("VitimaID").ToString() & " " & _
                "order by " & _
                        "	oap.CID_TP desc, oap.dthr desc "

                    ' Both the occurrence and the victim are concatenated as numbers into the SQL.
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' Filled per victim, so the rows read below belong only to this victim.
                    objCmd.Fill(ds, "HipotDiag")
                    ' This section has no header row; each row holds just the type and the
                    ' description.
                    If ds.Tables("HipotDiag").Rows.Count > 0 Then
                        Dim q As Integer = 0
                        ' Because of the CID_TP DESC sort, 'I' sorts before 'F', so initial
                        ' hypotheses come first, each group with the newest first.
                        For q = 0 To ds.Tables("HipotDiag").Rows.Count - 1
                            TR_HIPOT_DIAG = New TableRow
                            TR_HIPOT_DIAG.Style.Add("HEIGHT", "18px")
                            TC_HIPOT_DIAG = New TableCell
                            TC_HIPOT_DIAG.Style.Add("HEIGHT", "18px")
                            TC_HIPOT_DIAG.Style.Add("text-Align", "Center")
                            TC_HIPOT_DIAG.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' TIPO is one of two fixed strings built by the query's CASE, so it is
                            ' written without encoding.
                            TC_HIPOT_DIAG.Text = "<font face=arial size=1>" + ds.Tables("HipotDiag").Rows(q)("TIPO").ToString() + "</font>"
                            TC_HIPOT_DIAG.Wrap = True
                            TR_HIPOT_DIAG.Cells.Add(TC_HIPOT_DIAG)

                            TC_HIPOT_DIAG = New TableCell
                            TC_HIPOT_DIAG.Style.Add("HEIGHT", "18px")
                            TC_HIPOT_DIAG.Style.Add("text-Align", "Center")
                            TC_HIPOT_DIAG.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The CID description is encoded into the second cell.
                            TC_HIPOT_DIAG.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("HipotDiag").Rows(q)("DESCRICAO").ToString()) + "</font>"
                            TR_HIPOT_DIAG.Cells.Add(TC_HIPOT_DIAG)

                            TB_HIPOT_DIAG.Rows.Add(TR_HIPOT_DIAG)
                            TR_HIPOT_DIAG.Dispose()
                            TC_HIPOT_DIAG.Dispose()
                        Next

                        ' Cleared right after the loop, before the table is nested into TB1.
                        ds.Tables("HipotDiag").Clear()

                        Dim TR19 = New TableRow
                        Dim TC19 = New TableCell
                        TB_HIPOT_DIAG.Style.Add("Width", "100%")
                        TC19.Controls.Add(TB_HIPOT_DIAG)
                        TC19.Style.Add("Width", "100%")
                        TC19.Controls.Add(TB_HIPOT_DIAG)
                        TR19.Controls.Add(TC19)
                        TB1.Rows.Add(TR19)

                        TR19.Dispose()
                        TC19.Dispose()
                        TR_HIPOT_DIAG.Dispose()
                        TC_HIPOT_DIAG.Dispose()
                    Else

                        ' With no hypotheses, a single message row is added under the heading.
                        TR_HIPOT_DIAG = New TableRow
                        TC_HIPOT_DIAG = New TableCell
                        TC_HIPOT_DIAG.Text = "<font face=arial size=1>Vítima sem Hipotese de Diagnostico Preenchida.</font>"
                        TC_HIPOT_DIAG.Style.Add("HEIGHT", "18px")
                        TC_HIPOT_DIAG.Style.Add("text-Align", "Center")
                        TC_HIPOT_DIAG.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                        TR_HIPOT_DIAG.Cells.Add(TC_HIPOT_DIAG)
                        TR_HIPOT_DIAG.Style.Add("HEIGHT", "18px")
                        TB_HIPOT_DIAG.Rows.Add(TR_HIPOT_DIAG)

                        Dim TR19 = New TableRow
                        Dim TC19 = New TableCell
                        TB_HIPOT_DIAG.Style.Add("Width", "100%")
                        TC19.Controls.Add(TB_HIPOT_DIAG)
                        TC19.Style.Add("Width", "100%")
                        TC19.Controls.Add(TB_HIPOT_DIAG)
                        TR19.Controls.Add(TC19)
                        TB1.Rows.Add(TR19)

                        TR19.Dispose()
                        TC19.Dispose()
                        TR_HIPOT_DIAG.Dispose()
                        TC_HIPOT_DIAG.Dispose()
                    End If
                    ' This Clear runs on both branches. On the rows branch the table is already
                    ' empty from the Clear above.
                    ds.Tables("HipotDiag").Clear()
                    'END - HIPOTESE DIAGNOSTICO

                    Dim TR14 = New TableRow
                    ' This blank white row separates the clinical sections from the vehicle
                    ' section within the victim block.
                    Dim TC14 = New TableCell
                    TC14.Text = "<font face=arial size=1>&nbsp;</font>"
                    TC14.Style.Add("BACKGROUND-COLOR", "White")
                    TC14.Style.Add("HEIGHT", "18px")
                    TR14.Cells.Add(TC14)
                    TR14.Style.Add("HEIGHT", "18px")
                    TB1.Rows.Add(TR14)

                    'INICIO DO TRECHO DE VEICULO(S)
                    Dim TB_VEIC_AMBULANCIA = New Table
                    ' The vehicle section is a nested table, one row per movement row of the
                    ' occurrence.
                    Dim TR_VEIC_AMBULANCIA = New TableRow
                    Dim TC_VEIC_AMBULANCIA = New TableCell
                    TC_VEIC_AMBULANCIA.Text = "<Font face=arial size=2><b>VEICULO(S)</b></font>"
                    TC_VEIC_AMBULANCIA.Style.Add("text-align", "center")
                    TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#f5deb3") 'cor fundo
                    TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                    ' Nine columns: vehicle, crew, and the seven movement timestamps from
                    ' ENVIOEQUIPEDT to CHEGADABASEDT.
                    TC_VEIC_AMBULANCIA.ColumnSpan = 9
                    TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                    TR_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                    TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                    TR_VEIC_AMBULANCIA.Dispose()
                    TC_VEIC_AMBULANCIA.Dispose()

                    ' Vehicles are filtered by occurrence only. The IN subquery checks that this
                    ' victim belongs to the occurrence, which always holds for rows read from
                    ' VITIMAS above. Every victim of the occurrence therefore lists the same
                    ' vehicles. The inner join drops movements whose VEICULOID has no VEICULOS
                    ' row.
                    strSQL = "SELECT " & _
                    "OM.VEICULOID," & _
                    "VC.VEICULODS ," & _
                    "OM.ENVIOEQUIPEDT ," & _
                    "OM.SAIDABASEDT ," & _
                    "OM.CHEGADALOCALDT ," & _
                    "OM.SAIDALOCALDT ," & _
                    "OM.CHEGADADESTINODT ," & _
                    "OM.RETORNODESTINODT ," & _
                    "OM.CHEGADABASEDT " & _
                    " FROM OCORRENCIAMOVIMENTACAO OM INNER JOIN VEICULOS VC ON (OM.VEICULOID = VC.VEICULOID) WHERE OCORRENCIAID = " & Ocorrencia & " " & _
                    "AND OCORRENCIAID IN (SELECT OCORRENCIAID FROM VITIMAS WHERE VITIMAID = " & ds.Tables("VITIMAS").Rows(i)("VitimaID").ToString() & ")"

                    ' Both the occurrence and the victim id are concatenated into the SQL.
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' Filled per victim and cleared after its rows are built.
                    objCmd.Fill(ds, "dtVEIC_AMBULANCIA")
                    If ds.Tables("dtVEIC_AMBULANCIA").Rows.Count > 0 Then

                        ' The header cells are vehicle, crew, then the seven timestamps in the
                        ' order they are printed below.
                        TR_VEIC_AMBULANCIA = New TableRow
                        TR_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;VEÍCULO</font>"
                        TC_VEIC_AMBULANCIA.Wrap = True
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)

                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;EQUIPE</font>"
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                        TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;ENVIO EQUIPE</font>"
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                        TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;SAIDA BASE</font>"
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                        TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)


                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;CHEGADA LOCAL</font>"
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                        TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;SAIDA LOCAL</font>"
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                        TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;CHEGADA DESTINO</font>"
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                        TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)


                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;RETORNO DESTINO</font>"
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                        TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;CHEGADA BASE</font>"
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                        TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                        TR_VEIC_AMBULANCIA.Dispose()
                        TC_VEIC_AMBULANCIA.Dispose()


                        ' This local p hides the class field p of the same name.
                        Dim p As Integer = 0
                        ' One row per movement. For each one, a crew query runs before its
                        ' timestamps are printed.
                        For p = 0 To ds.Tables("dtVEIC_AMBULANCIA").Rows.Count - 1
                            TR_VEIC_AMBULANCIA = New TableRow
                            TR_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA = New TableCell
                            TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                            TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The vehicle description is encoded into the first cell.
                            TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>&nbsp;" + Server.HtmlEncode(ds.Tables("dtVEIC_AMBULANCIA").Rows(p)("VEICULODS").ToString()) + "</font>"
                            TC_VEIC_AMBULANCIA.Wrap = True
                            TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)

                            TC_VEIC_AMBULANCIA = New TableCell
                            TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                            TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            '19/03/2015
                            strSQL = "SELECT " &
                                  "(SELECT ProfissionalNM +'(' + ProfissionalTP + ')' FROM PROFISSIONAIS where ProfissionalID = FO.ProfissionalID) as PROF" &
                                      " FROM FORMEQUIPE_OCORRENCIAVEICULOPROFISSIONAL  FO " &
                                     "WHERE OCORRENCIAID = " & Ocorrencia &
                                    " AND VEICULOID = " & ds.Tables("dtVEIC_AMBULANCIA").Rows(p)("VEICULOID").ToString() & " "
                            ' Crew members are selected by occurrence and vehicle. Each name comes
                            ' from a subquery built as 'Name(Type)'. In SQL Server, with the
                            ' default CONCAT_NULL_YIELDS_NULL setting, a NULL name or type makes
                            ' the whole value NULL, and that crew line is empty.
                            objCmd.SelectCommand.CommandText = strSQL
                            objCmd.SelectCommand.Connection = objConn
                            ' Filled once per vehicle, so the crew list below holds only this
                            ' vehicle's professionals.
                            objCmd.Fill(ds, "dtVEIC_AMBULANCIA_PROF")
                            ' The crew cell opens its font tag once, adds one encoded name per
                            ' line followed by <BR>, then closes the tag.
                            Dim q As Integer = 0
                            TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>"
                            ' With two professionals, the cell reads
                            ' 'Name(Type)<BR>Name(Type)<BR>' inside one font tag.
                            For q = 0 To ds.Tables("dtVEIC_AMBULANCIA_PROF").Rows.Count - 1
                                TC_VEIC_AMBULANCIA.Text = TC_VEIC_AMBULANCIA.Text & Server.HtmlEncode(ds.Tables("dtVEIC_AMBULANCIA_PROF").Rows(q)("PROF").ToString()) + "<BR>"
                            Next
                            TC_VEIC_AMBULANCIA.Text = TC_VEIC_AMBULANCIA.Text & "</font>"
                            TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                            TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                            ' Cleared per vehicle. Otherwise the next vehicle's crew cell would
                            ' also list this vehicle's professionals.
                            ds.Tables("dtVEIC_AMBULANCIA_PROF").Clear()
                            '19/03/2015


                            TC_VEIC_AMBULANCIA = New TableCell
                            TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                            TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' Each timestamp cell prints its column with ToString. A NULL
                            ' timestamp gives an empty cell.
                            TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>" + ds.Tables("dtVEIC_AMBULANCIA").Rows(p)("ENVIOEQUIPEDT").ToString() + "</font>"
                            TC_VEIC_AMBULANCIA.Wrap = True
                            TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                            TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                            TC_VEIC_AMBULANCIA = New TableCell
                            TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                            TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>" + ds.Tables("dtVEIC_AMBULANCIA").Rows(p)("SAIDABASEDT").ToString() + "</font>"
                            TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                            TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                            TC_VEIC_AMBULANCIA = New TableCell
                            TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                            TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>" + ds.Tables("dtVEIC_AMBULANCIA").Rows(p)("CHEGADALOCALDT").ToString() + "</font>"
                            TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                            TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                            TC_VEIC_AMBULANCIA = New TableCell
                            TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                            TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>" + ds.Tables("dtVEIC_AMBULANCIA").Rows(p)("SAIDALOCALDT").ToString() + "</font>"
                            TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                            TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                            TC_VEIC_AMBULANCIA = New TableCell
                            TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                            TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>" + ds.Tables("dtVEIC_AMBULANCIA").Rows(p)("CHEGADADESTINODT").ToString() + "</font>"
                            TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                            TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                            TC_VEIC_AMBULANCIA = New TableCell
                            TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                            TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>" + ds.Tables("dtVEIC_AMBULANCIA").Rows(p)("RETORNODESTINODT").ToString() + "</font>"
                            TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                            TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                            TC_VEIC_AMBULANCIA = New TableCell
                            TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                            TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                            TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>" + ds.Tables("dtVEIC_AMBULANCIA").Rows(p)("CHEGADABASEDT").ToString() + "</font>"
                            TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                            TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)


                            TR_VEIC_AMBULANCIA.Dispose()
                            TC_VEIC_AMBULANCIA.Dispose()
                        Next

                        ' Cleared after the loop so the next victim's vehicle Fill starts empty.
                        ' The next victim will list the same vehicles.
                        ds.Tables("dtVEIC_AMBULANCIA").Clear()

                        ' The vehicle table is nested into TB1 at full width.
                        Dim TR20 = New TableRow
                        Dim TC20 = New TableCell
                        TB_VEIC_AMBULANCIA.Style.Add("Width", "100%")
                        TC20.Controls.Add(TB_VEIC_AMBULANCIA)
                        TC20.Style.Add("Width", "100%")
                        TC20.Controls.Add(TB_VEIC_AMBULANCIA)
                        TR20.Controls.Add(TC20)
                        TB1.Rows.Add(TR20)

                        TR20.Dispose()
                        TC20.Dispose()
                        TR_VEIC_AMBULANCIA.Dispose()
                        TC_VEIC_AMBULANCIA.Dispose()
                    Else

                        ' With no movement rows, a single message row is added under the
                        ' VEICULO(S) heading.
                        TR_VEIC_AMBULANCIA = New TableRow
                        TC_VEIC_AMBULANCIA = New TableCell
                        TC_VEIC_AMBULANCIA.Text = "<font face=arial size=1>Vítima sem Decisão Gestora.</font>"
                        TC_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TC_VEIC_AMBULANCIA.Style.Add("text-Align", "Center")
                        TC_VEIC_AMBULANCIA.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                        TR_VEIC_AMBULANCIA.Cells.Add(TC_VEIC_AMBULANCIA)
                        TR_VEIC_AMBULANCIA.Style.Add("HEIGHT", "18px")
                        TB_VEIC_AMBULANCIA.Rows.Add(TR_VEIC_AMBULANCIA)

                        Dim TR20 = New TableRow
                        Dim TC20 = New TableCell
                        TB_VEIC_AMBULANCIA.Style.Add("Width", "100%")
                        TC20.Controls.Add(TB_VEIC_AMBULANCIA)
                        TC20.Style.Add("Width", "100%")
                        TC20.Controls.Add(TB_VEIC_AMBULANCIA)
                        TR20.Controls.Add(TC20)
                        TB1.Rows.Add(TR20)

                        TR20.Dispose()
                        TC20.Dispose()
                        TR_VEIC_AMBULANCIA.Dispose()
                        TC_VEIC_AMBULANCIA.Dispose()

                    End If
                    '******** END - VEICULO(S) ************

                    ' '******** MOVIMENTACAO DA OCORRENCIA ************
                    Dim TB_MOVIMENTACAO_OCORR = New Table
                    ' The movement section is a nested table with four columns per status change.
                    Dim TR_MOVIMENTACAO_OCORR = New TableRow
                    Dim TC_MOVIMENTACAO_OCORR = New TableCell
                    TC_MOVIMENTACAO_OCORR.Text = "<Font face=arial size=2><b>MOVIMENTAÇÃO DA OCORRÊNCIA</b></font>"
                    TC_MOVIMENTACAO_OCORR.Style.Add("text-align", "center")
                    TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#f5deb3") 'cor fundo
                    TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                    ' Four columns: date/time, done by, origin and destination.
                    TC_MOVIMENTACAO_OCORR.ColumnSpan = 4
                    TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)
                    TR_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                    TB_MOVIMENTACAO_OCORR.Rows.Add(TR_MOVIMENTACAO_OCORR)

                    TR_MOVIMENTACAO_OCORR.Dispose()
                    TC_MOVIMENTACAO_OCORR.Dispose()

                    ' ISNULL sits inside the subquery, so 'LIGAÇÃO' appears only when a matching
                    ' operator row has a null name. When OPERADORORIGEM is null or matches no row,
                    ' the subquery itself returns NULL and the ORIGEM cell is empty. Rows are
                    ' ordered oldest first, while the decision, assessment and hypothesis sections
                    ' list newest first.
                    strSQL = "SELECT " & _
                                " 	(SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = PO.OPERADORID) AS EFETUADO," & _
                                " 	(SELECT ISNULL(OPERADORNM,'LIGAÇÃO') FROM OPERADORESDADOS WHERE OPERADORID = PO.OPERADORORIGEM) AS ORIGEM," & _
                               " 	(SELECT OPERADORNM FROM OPERADORESDADOS WHERE OPERADORID = PO.OPERADORDESTINO) AS DESTINO," & _
                             " 	PO.OrigemDTHR AS DATA FROM " & _
                             " 	POSICAOOCORRENCIAS PO where" & _
                             " 	PO.OcorrenciaID =" & Ocorrencia & " " & _
                             "	and PO.VitimaID = " & ds.Tables("VITIMAS").Rows(i)("VitimaID").ToString() & " " & _
                    "ORDER BY " & _
                            "	PO.ORIGEMDTHR "

                    ' Each of the three operator names comes from its own scalar subquery against
                    ' OPERADORESDADOS.
                    objCmd.SelectCommand.CommandText = strSQL
                    objCmd.SelectCommand.Connection = objConn
                    ' Filled per victim. It is cleared on the rows branch and again after the If.
                    objCmd.Fill(ds, "MovOcorrencia")
                    If ds.Tables("MovOcorrencia").Rows.Count > 0 Then

                        ' The header cells DATA/HORA, EFETUADO POR, ORIGEM EM and DESTINO EM match
                        ' the four data cells built in the loop.
                        TR_MOVIMENTACAO_OCORR = New TableRow
                        TR_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                        TC_MOVIMENTACAO_OCORR = New TableCell
                        TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                        TC_MOVIMENTACAO_OCORR.Style.Add("text-Align", "Center")
                        TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_MOVIMENTACAO_OCORR.Text = "<font face=arial size=1><B>DATA/HORA</font>"
                        TC_MOVIMENTACAO_OCORR.Wrap = True
                        TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)

                        TC_MOVIMENTACAO_OCORR = New TableCell
                        TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                        TC_MOVIMENTACAO_OCORR.Style.Add("text-Align", "Center")
                        TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_MOVIMENTACAO_OCORR.Text = "<font face=arial size=1><B>EFETUADO POR</font>"
                        TC_MOVIMENTACAO_OCORR.Wrap = True
                        TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)

                        TC_MOVIMENTACAO_OCORR = New TableCell
                        TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                        TC_MOVIMENTACAO_OCORR.Style.Add("text-Align", "Center")
                        TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_MOVIMENTACAO_OCORR.Text = "<font face=arial size=1><B>ORIGEM EM</font>"
                        TC_MOVIMENTACAO_OCORR.Wrap = True
                        TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)

                        TC_MOVIMENTACAO_OCORR = New TableCell
                        TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                        TC_MOVIMENTACAO_OCORR.Style.Add("text-Align", "Center")
                        TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#fff3d5")
                        TC_MOVIMENTACAO_OCORR.Text = "<font face=arial size=1><B>DESTINO EM</font>"
                        TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)
                        TB_MOVIMENTACAO_OCORR.Rows.Add(TR_MOVIMENTACAO_OCORR)

                        TR_MOVIMENTACAO_OCORR.Dispose()
                        TC_MOVIMENTACAO_OCORR.Dispose()


                        Dim q As Integer = 0
                        ' One row per status change, oldest first.
                        For q = 0 To ds.Tables("MovOcorrencia").Rows.Count - 1
                            TR_MOVIMENTACAO_OCORR = New TableRow
                            TR_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                            TC_MOVIMENTACAO_OCORR = New TableCell
                            TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                            TC_MOVIMENTACAO_OCORR.Style.Add("text-Align", "Center")
                            TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The origin timestamp is printed with ToString, so it follows the
                            ' server's culture.
                            TC_MOVIMENTACAO_OCORR.Text = "<font face=arial size=1>" + ds.Tables("MovOcorrencia").Rows(q)("DATA").ToString() + "</font>"
                            TC_MOVIMENTACAO_OCORR.Wrap = True
                            TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)

                            TC_MOVIMENTACAO_OCORR = New TableCell
                            TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                            TC_MOVIMENTACAO_OCORR.Style.Add("text-Align", "Center")
                            TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The operator who made the change is encoded. It is empty when
                            ' PO.OPERADORID matches no operator.
                            TC_MOVIMENTACAO_OCORR.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("MovOcorrencia").Rows(q)("EFETUADO").ToString()) + "</font>"
                            TC_MOVIMENTACAO_OCORR.Wrap = True
                            TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)

                            TC_MOVIMENTACAO_OCORR = New TableCell
                            TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                            TC_MOVIMENTACAO_OCORR.Style.Add("text-Align", "Center")
                            TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The origin is encoded. It shows 'LIGAÇÃO' only when a matching
                            ' operator row has a null name.
                            TC_MOVIMENTACAO_OCORR.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("MovOcorrencia").Rows(q)("ORIGEM").ToString()) + "</font>"
                            TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)

                            TC_MOVIMENTACAO_OCORR = New TableCell
                            TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                            TC_MOVIMENTACAO_OCORR.Style.Add("text-Align", "Center")
                            TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                            ' The destination operator is encoded, and is empty when no operator
                            ' matches.
                            TC_MOVIMENTACAO_OCORR.Text = "<font face=arial size=1>" + Server.HtmlEncode(ds.Tables("MovOcorrencia").Rows(q)("DESTINO").ToString()) + "</font>"
                            TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)

                            TB_MOVIMENTACAO_OCORR.Rows.Add(TR_MOVIMENTACAO_OCORR)

                            TR_MOVIMENTACAO_OCORR.Dispose()
                            TC_MOVIMENTACAO_OCORR.Dispose()
                        Next

                        ' Cleared inside the rows branch. The Clear after the If runs again on an
                        ' empty table.
                        ds.Tables("MovOcorrencia").Clear()

                        ' The movement table is nested into TB1 at full width, as the last section
                        ' of the victim block.
                        Dim TR21 = New TableRow
                        Dim TC21 = New TableCell
                        TB_MOVIMENTACAO_OCORR.Style.Add("Width", "100%")
                        TC21.Controls.Add(TB_MOVIMENTACAO_OCORR)
                        TC21.Style.Add("Width", "100%")
                        TC21.Controls.Add(TB_MOVIMENTACAO_OCORR)
                        TR21.Controls.Add(TC21)
                        TB1.Rows.Add(TR21)

                        TR21.Dispose()
                        TC21.Dispose()
                        TR_MOVIMENTACAO_OCORR.Dispose()
                        TC_MOVIMENTACAO_OCORR.Dispose()
                    Else

                        ' With no movement rows, a single message row is added under the heading.
                        TR_MOVIMENTACAO_OCORR = New TableRow
                        TC_MOVIMENTACAO_OCORR = New TableCell
                        TC_MOVIMENTACAO_OCORR.Text = "<font face=arial size=1>Vítima sem movimentação de status na ocorrência.</font>"
                        TC_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                        TC_MOVIMENTACAO_OCORR.Style.Add("text-Align", "Center")
                        TC_MOVIMENTACAO_OCORR.Style.Add("BACKGROUND-COLOR", "#ffffe6")
                        TR_MOVIMENTACAO_OCORR.Cells.Add(TC_MOVIMENTACAO_OCORR)
                        TR_MOVIMENTACAO_OCORR.Style.Add("HEIGHT", "18px")
                        TB_MOVIMENTACAO_OCORR.Rows.Add(TR_MOVIMENTACAO_OCORR)

                        Dim TR21 = New TableRow
                        Dim TC21 = New TableCell
                        TB_MOVIMENTACAO_OCORR.Style.Add("Width", "100%")
                        TC21.Controls.Add(TB_MOVIMENTACAO_OCORR)
                        TC21.Style.Add("Width", "100%")
                        TC21.Controls.Add(TB_MOVIMENTACAO_OCORR)
                        TR21.Controls.Add(TC21)
                        TB1.Rows.Add(TR21)

                        TR21.Dispose()
                        TC21.Dispose()
                        TR_MOVIMENTACAO_OCORR.Dispose()
                        TC_MOVIMENTACAO_OCORR.Dispose()

                    End If
                    ' Runs on both branches, so MovOcorrencia is empty before the next victim's
                    ' Fill.
                    ds.Tables("MovOcorrencia").Clear()
                    '******** END - MOVIMENTACAO DA OCORRENCIA ************

                    Dim TR15 = New TableRow
                    ' This blank white row closes the victim block and separates it from the next
                    ' victim's VÍTIMAS heading.
                    Dim TC15 = New TableCell
                    TC15.Text = "<font face=arial size=1>&nbsp;</font>"
                    TC15.Style.Add("BACKGROUND-COLOR", "White")
                    TC15.Style.Add("HEIGHT", "18px")
                    TR15.Cells.Add(TC15)
                    TR15.Style.Add("HEIGHT", "18px")
                    TB1.Rows.Add(TR15)

                    '****************************************
                Next
            Else
                ' With no victims, Label4 reads 'Sem Vítimas' and TB1 gets no rows.
                Label4.Text = "Sem Vítimas"
            End If
            ' Rows are cleared only after the loop, because every per-victim section above reads
            ' VITIMAS by index i.
            ds.Tables("VITIMAS").Clear()
            '****************
            'End Vitimas
            '****************
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only when a control in the markup names it as its click
    ''' handler. It sends the browser to RelatOcorrencia.aspx.
    ''' </summary>
    Private Sub btn_new_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Response.Redirect with only a URL ends the current response, so nothing after it runs
        ' for this request.
        Response.Redirect("RelatOcorrencia.aspx")
    End Sub
End Class
