' Renders a read-only record of one emergency occurrence, identified by the OcoCodId request
' value, as a printable page. Page_Load stamps the emission date and time and hands the id to
' CarregaDadosFicha. That method fills the page in a fixed order: header labels, victims,
' unstructured and structured assessments, technical decision, conclusion, vehicle movement and
' occurrence movement. Each section runs a ClFicha query and builds an HTML string in the shared
' tbString field, then assigns it to a Literal. The fields m_DtR, tbString, linhaCount, icount and
' vitimaID are reset and reused by every section, so sections must not be interleaved.
Imports System.Web.UI.WebControls
Imports System.Web.UI

''' <summary>
''' Code-behind for the ficha page; all work happens during Load, and nothing here responds to
''' postback events.
''' </summary>
Public Class ficha_ocorrenciaM
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' HTML accumulator for the section being built. Each section restarts it at a single space, so
    ''' a section with no rows still sets its Literal to " ".
    ''' </summary>
    Dim tbString As String
    ''' <summary>
    ''' Victim id shared by the structured assessment and technical decision sections; each section
    ''' sets it before reading it.
    ''' </summary>
    Dim vitimaID As Integer
    ''' <summary>
    ''' Row index used alongside each For Each. It starts at 0 and is incremented at the end of
    ''' every pass, so it always points at the row the loop is on.
    ''' </summary>
    Dim linhaCount As Integer
    ''' <summary>
    ''' Victim counter shown in the "Vítima" boxes. It is reset per section, but the sections
    ''' advance it by different rules.
    ''' </summary>
    Dim icount As Integer
    ''' <summary>
    ''' Holds whichever query result the current section is reading; each section reassigns it.
    ''' </summary>
    Dim m_DtR As DataTable


#Region "Declaração de Propriedades"

    ''' <summary>
    ''' Exposes m_DtR. After Page_Load finishes, it refers to the last section's table, which has
    ''' been emptied.
    ''' </summary>
    Public Property DtR() As DataTable
        Get
            Return m_DtR
        End Get
        Set(ByVal value As DataTable)
            m_DtR = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Runs on every request, postbacks included, and rebuilds the whole page from the database
    ''' each time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim idOcorrencia As Long


        ' Emission date and time come from the server clock. Its string is passed to the DataHr
        ' helpers for display.
        lbl_dataEmissao.Text = DataHr.FormataData(Date.Now.ToString)
        lbl_horaEmissao.Text = DataHr.FormataHora(Date.Now.ToString)

        ' Request.Item searches query string, form, cookies and server variables. A missing value
        ' converts to 0, while non-numeric text throws FormatException.
        idOcorrencia = Convert.ToInt64(Request.Item("OcoCodId"))
        lbl_numOcorrencia.Text = idOcorrencia.ToString

        CarregaDadosFicha(idOcorrencia)
    End Sub

    ''' <summary>
    ''' Every ClFicha call receives the id as a string. Section order matters only because the
    ''' sections share the class fields, each of which is re-initialised before use.
    ''' </summary>
    Private Sub CarregaDadosFicha(OcoCodId As Long)

        ' One ClFicha instance serves all queries of the page.
        Dim m_Itens As New ClFicha

        ' EXIBE DADOS DA OCORRENCIA
        linhaCount = 0

        ' Only the first row (linhaCount is 0) is read; any further rows are ignored.
        m_DtR = m_Itens.DadosOcorrencia(OcoCodId.ToString)

        ' With no rows, every header label keeps its markup value, and only the occurrence number
        ' set in Page_Load appears.
        If m_DtR.Rows.Count > 0 Then

            lbl_numOcorrencia.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("OcorrenciaID").ToString)
            lbl_qtVitima.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("VitimasNM").ToString)
            ' Date fields go through DataHr.FormataDH rather than Server.HtmlEncode, so whatever
            ' that helper returns is written as is.
            lbl_DtHrInicio.Text = DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("dhInicio").ToString)
            lbl_DtHrTermino.Text = DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("dhfinal").ToString)
            lbl_ClassRisco.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("RISCODS").ToString)
            lbl_tipoOco.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("TipoDS").ToString)
            lbl_motivoOco.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("MotivoDS").ToString)
            lbl_nomeSolicitante.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("SolicitanteNM").ToString)
            lbl_lograOco.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("endereco").ToString)
            lbl_bairroOco.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("Bairro").ToString)
            lbl_cidadeOco.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("Municipio").ToString)
            lbl_cepOco.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("CEP").ToString)
            lbl_refOco.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("ReferenciaDS").ToString)
            lbl_tipoLigacao.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("LigacaoTPDS").ToString)
            lbl_telSolicitante.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("tel").ToString())
            lbl_queixa.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("QueixaDS").ToString())
            lbl_origemLigacao.Text = Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("OrigemOcoDS").ToString)


        End If


        ' Empties the occurrence table before m_DtR is pointed at the victims result.
        m_DtR.Clear()

        ' EXIBE DADOS DAS VITIMAS
        m_DtR = m_Itens.DadosVitima(OcoCodId.ToString)

        ' Numbering here is positional: the third victim row is labelled "Vítima 3", since the
        ' label is linhaCount + 1.
        tbString = " "
        linhaCount = 0

        If m_DtR.Rows.Count > 0 Then
            ' The loop variable linha is not read; cells come from m_DtR.Rows(linhaCount), which
            ' matches linha because linhaCount advances once per pass.
            For Each linha As DataRow In m_DtR.Rows

                tbString &= "<table width='100%' border='0' class='tb-vitimas-regulamentacao' cellspacing='0' cellpadding='0'>"
                tbString &= "<tr>"
                tbString &= " <td align='center' class='numero-vimitas'> Vítima <p class='numero-vitima'> " & linhaCount + 1 & "</p> </td>"
                tbString &= " <td style='padding:0;'>"
                tbString &= " <table width='100%' class='dados-vitimas' border='0' cellspacing='0' cellpadding='0'>"
                tbString &= " <tr>"
                ' Every database value is HTML-encoded before concatenation, because the string is
                ' emitted unescaped through a Literal.
                tbString &= " <td> Nome: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("VitimaNM").ToString) & "</td>"
                tbString &= " <td> Idade: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("Idade").ToString) & "&nbsp;" & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("IdadeTPDS").ToString) & "</td>"
                tbString &= " <td> Sexo: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("SexoDS").ToString) & "</td>"
                tbString &= " </tr>"
                tbString &= " <tr>"
                tbString &= " <td> Classificação: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("ClassifVitimaDS").ToString) & "</td>"
                tbString &= " <td> CNS: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("CNS").ToString) & "</td>"
                tbString &= " <td> Documento: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("DocumentoNM").ToString) & "</td>"
                tbString &= " </tr>"
                tbString &= " <tr>"
                ' The address parts are joined with &nbsp;, so an empty part leaves two adjacent
                ' spaces rather than being skipped.
                tbString &= " <td colspan='3'> Endereço: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("Abreviatura").ToString) & "&nbsp;" & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("Logradouro").ToString) & "&nbsp;" & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("Numero").ToString) & "&nbsp;" & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("BairroDS").ToString) & "</td>"
                tbString &= " </tr>"
                tbString &= " </table>"
                tbString &= " </td>"
                tbString &= " </tr>"
                tbString &= " </table>"

                linhaCount += 1
            Next
        End If
        ' Literal controls write Text directly into the response, so tbString must already be
        ' valid, encoded HTML.
        lit_tbVitima.Text = tbString

        ' EXIBE DADOS DA AVALIACAO NAO ESTRUTURADA
        m_DtR.Clear()

        tbString = " "
        linhaCount = 0

        m_DtR = m_Itens.AvaliacaoNaoEstruturada(OcoCodId.ToString)
        icount = 0

        ' Tracks the VITIMAID of the previous row so the counter changes only when the victim
        ' changes.
        Dim vitimaNaoEstrID As Integer

        If m_DtR.Rows.Count > 0 Then
            ' Rows come ordered by VITIMAID; icount rises by one each time the victim changes, and
            ' the label shows icount + 1. For example, VITIMAIDs 7, 9, 9 are numbered 1, 2, 2.
            vitimaNaoEstrID = Convert.ToInt32(m_DtR.Rows(linhaCount).Item("VITIMAID"))
            For Each linha As DataRow In m_DtR.Rows
                ' These numbers count distinct victims that have assessments, not positions in the
                ' victims section. For victims 7, 8 and 9, with assessments only for 7 and 9, they
                ' show 1 and 2, while the victims section shows 1 and 3.
                If vitimaNaoEstrID <> Convert.ToInt32(m_DtR.Rows(linhaCount).Item("VITIMAID")) Then
                    icount += 1
                    vitimaNaoEstrID = Convert.ToInt32(m_DtR.Rows(linhaCount).Item("VITIMAID"))
                End If
                ' The formatted date is built once per row and inserted without HtmlEncode, like
                ' the other FormataDH values.
                Dim dtHr As String = DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("DTHR").ToString)

                tbString &= "<table width='100%' border='0' class='tb-vitimas-regulamentacao' cellspacing='0' cellpadding='0'>"
                tbString &= " <tr>"
                tbString &= " <td class='numero-vitimas' align='center'> Vitima <p class='numero-vitima'> " & icount + 1 & "</p> </td>"
                tbString &= " <td style='padding:0;'>"
                tbString &= " <table class='dados-vitimas' border='0' cellpadding='0' cellspacing='0' width='100%'>"
                tbString &= " <tr>"
                tbString &= " <td> Profissional:&nbsp; " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("OperadorNM").ToString) & "</td>"
                tbString &= " <td>Data/Hora:&nbsp" & dtHr & "</td>"
                tbString &= " </tr>"
                tbString &= " <tr>"
                tbString &= " <td colspan='2'> Avaliação:&nbsp; " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("AVALICAO").ToString) & "</td>"
                tbString &= " </tr>"
                tbString &= " </table>"
                tbString &= " </td>"
                tbString &= " </tr>"
                tbString &= " </table>"
                linhaCount += 1
            Next
        End If
        ' A victim with several assessment rows gets one box per row, each repeating the same
        ' victim number.
        lit_AvNaoEstr.Text = tbString


        ' EXIBE DADOS DA AVALIACAO ESTRUTURADA
        m_DtR.Clear()

        tbString = " "
        linhaCount = 0
        icount = 0
        ' Item id sent to AvaliacaoEstruturada; it is reassigned before each of the twelve item
        ' queries.
        Dim _AvaliacaoItemID As String
        Dim _tpambiente As Integer
        ' Holds TPAMBIENTEID as read, then is overwritten with its display letter.
        Dim str As String
        Dim dtItem As DataTable

        ' One pass per victim, in the order and with the number of the victims section.
        For Each vitima As DataRow In m_Itens.DadosVitima(OcoCodId.ToString).Rows
            ' Convert.ToInt32 throws on a DBNull VitimaId, which would stop the whole page.
            vitimaID = Convert.ToInt32(vitima.Item("VitimaId"))
            ' The counter rises before the victim's rows are read and is displayed without + 1. A
            ' victim with no structured rows still uses a number, so with victims 7, 8 and 9 and
            ' rows only for 9, the box reads 3, matching the victims section.
            icount += 1
            ' linhaCount restarts for each victim because it indexes the new m_DtR returned below.
            linhaCount = 0
            ' Each returned row produces one table: FichaNM and TPAMBIENTEID identify the ficha
            ' whose items are fetched.
            m_DtR = m_Itens.SelecionaAvE(OcoCodId.ToString, vitimaID)

            If m_DtR.Rows.Count > 0 Then
                For Each linha As DataRow In m_DtR.Rows
                    str = m_DtR.Rows(linhaCount).Item("TPAMBIENTEID").ToString
                    ' The integer form is passed to the item queries. A non-numeric TPAMBIENTEID
                    ' throws here.
                    _tpambiente = Convert.ToInt32(str)

                    tbString &= "<table width='100%' border='0' class='tb-vitimas-regulamentacao' cellspacing='0' cellpadding='0'>"
                    tbString &= " <tr>"
                    tbString &= " <td align='center' class='numero-vimitas'> <p class='numero-vitima'> " & icount & "</p> Vítima  </td>"
                    tbString &= " <td style='padding:0;'>"
                    tbString &= " <table width='100%' class='dados-vitimas' border='0' cellspacing='0' cellpadding='0'>"
                    ' The thirteen headings match the thirteen cells appended below: the letter,
                    ' four chosen alternatives (202 to 205) and eight typed values (206 to 213).
                    tbString &= " <tr><th>A</th><th>Estado Conciê.</th><th>Pulso</th><th>Col. Pele</th><th>Respiração</th><th>PA Ini</th><th>PA Fim</th><th>FC</th><th>FR</th><th>Glasgow</th><th>Temp</th><th>Glicemia</th><th>Escore Trauma</th></tr>"

                    ' Only 1, 2 and 3 become letters; any other value is shown as its original
                    ' text.
                    If str = "1" Then
                        str = "D"
                    ElseIf str = "2" Then
                        str = "L"
                    ElseIf str = "3" Then
                        str = "T"
                    End If
                    tbString &= "<td>" & Server.HtmlEncode(str) & "</td>"

                    _AvaliacaoItemID = "202"

                    ' Each item is a separate database call, so one ficha row costs twelve
                    ' queries. For example, two victims with three fichas each make 72 calls.
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    ' Each call returns the item's one row in this ficha. Scene items (202-205) show the
                    ' chosen alternative; vital signs (206-213) the typed value, kept in PERGUNTATX.
                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("ALTERNATIVADS").ToString) & "</td>"

                    ' The table is emptied before dtItem is pointed at the next item's result.
                    dtItem.Clear()
                    _AvaliacaoItemID = "203"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("ALTERNATIVADS").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "204"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("ALTERNATIVADS").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "205"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("ALTERNATIVADS").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "206"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    ' From item 206 onwards, the cell reads PERGUNTATX instead of ALTERNATIVADS.
                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("PERGUNTATX").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "207"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("PERGUNTATX").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "208"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("PERGUNTATX").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "209"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("PERGUNTATX").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "210"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("PERGUNTATX").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "211"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("PERGUNTATX").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "212"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("PERGUNTATX").ToString) & "</td>"

                    dtItem.Clear()
                    _AvaliacaoItemID = "213"
                    dtItem = m_Itens.AvaliacaoEstruturada(OcoCodId.ToString, vitimaID.ToString, m_DtR.Rows(linhaCount).Item("FichaNM").ToString, _AvaliacaoItemID, _tpambiente.ToString)

                    tbString &= "<td>" & Server.HtmlEncode(dtItem.Rows(0).Item("PERGUNTATX").ToString) & "</td>"

                    dtItem.Clear()
                    ' Closes the inner table, its cell, the outer row and the outer table, in that
                    ' order.
                    tbString &= "</table></td></tr></table>"
                    linhaCount += 1
                Next
            End If
        Next
        ' If DadosVitima returns no rows, this Literal is set to " ".
        lit_AvEstruturada.Text = tbString


        ' EXIBE DADOS DA DECISÃO TECNICA
        m_DtR.Clear()

        tbString = " "
        linhaCount = 0
        icount = 0
        ' The rows are numbered with the same change-of-VITIMAID counter as the unstructured
        ' assessments.
        m_DtR = m_Itens.DecisaoTecnica(OcoCodId.ToString)

        If m_DtR.Rows.Count > 0 Then
            ' vitimaID still holds the last victim from the structured section, so it is reseeded
            ' from the first row before comparisons.
            vitimaID = Convert.ToInt32(m_DtR.Rows(linhaCount).Item("VITIMAID"))
            For Each linha As DataRow In m_DtR.Rows
                If vitimaID <> Convert.ToInt32(m_DtR.Rows(linhaCount).Item("VITIMAID")) Then
                    icount += 1
                    vitimaID = Convert.ToInt32(m_DtR.Rows(linhaCount).Item("VITIMAID"))
                End If

                tbString &= " <table class='tb-vitimas-regulamentacao' border='0' cellpadding='0' cellspacing='0' width='100%'>"
                tbString &= "<tbody>"
                tbString &= "<tr>"
                tbString &= "<td class='numero-vimitas' align='center'>  Vítima<p class='numero-vitima'>" & icount + 1 & "</p>  </td>"
                tbString &= "  <td style='padding:0;'><table class='dados-vitimas' border='0' cellpadding='0' cellspacing='0' width='100%'>"
                tbString &= "<tbody>"
                tbString &= "<tr>  <td>Profissional: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("OPERADOR_DECISAO").ToString) & "</td>  "
                tbString &= " <td>Data/Hora: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("DTHR_DECISAO_GESTORAID").ToString) & "</td>"
                ' The same STATUS column fills all three Situação cells of a row: decision,
                ' destination and intercurrence.
                tbString &= "  <td>Situação: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("STATUS").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr>"
                tbString &= "  <td colspan='3'>Decisão: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("TRANSPORTE").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr>  <td>Profissional: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("OPERADOR_DESTINO").ToString) & "</td>  "
                tbString &= " <td>Data/Hora: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("DTHR_DESTINOID").ToString) & "</td>"
                tbString &= "  <td>Situação: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("STATUS").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr>"
                tbString &= "  <td colspan='3'>Destino: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("DESTINO").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr>"
                tbString &= "  <td>Profissional: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("OPERADOR_INTERCORRENCIA").ToString) & "</td>"
                tbString &= "   <td>Data/Hora: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("DTHR_INTERCORRENCIAID").ToString) & "</td>"
                tbString &= "  <td>Situação: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("STATUS").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr>"
                tbString &= "  <td colspan='3'>Intercorrência: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("INTERCORRENCIA").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr>"
                tbString &= "  <td colspan='3'>Observação: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("OBSERVACAO").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "</tbody>"
                tbString &= "</table>"
                tbString &= "</td>"
                tbString &= "</tr>"
                tbString &= "</tbody>  "
                tbString &= "</table>"
                linhaCount += 1
            Next
        End If
        lit_decTecnica.Text = tbString

        ' EXIBE DADOS DA CONCLUSÃO
        m_DtR.Clear()

        tbString = " "
        linhaCount = 0
        icount = 0
        ' The same counting scheme applies again: consecutive rows of one victim share a number,
        ' and a new VITIMAID advances it.
        m_DtR = m_Itens.Conclusao(OcoCodId.ToString)

        If m_DtR.Rows.Count > 0 Then
            vitimaID = Convert.ToInt32(m_DtR.Rows(linhaCount).Item("VITIMAID"))
            For Each linha As DataRow In m_DtR.Rows
                If vitimaID <> Convert.ToInt32(m_DtR.Rows(linhaCount).Item("VITIMAID")) Then
                    icount += 1
                    vitimaID = Convert.ToInt32(m_DtR.Rows(linhaCount).Item("VITIMAID"))
                End If

                tbString &= " <table class='tb-vitimas-regulamentacao' border='0' cellpadding='0' cellspacing='0' width='100%'>"
                tbString &= "<tbody>"
                tbString &= "<tr>"
                tbString &= "<td class='numero-vimitas' align='center'>  Vítima<p class='numero-vitima'>" & icount + 1 & "</p></td>"
                tbString &= "<td style='padding:0;'><table class='dados-vitimas' border='0' cellpadding='0' cellspacing='0' width='100%'>"
                tbString &= "<tbody>"
                tbString &= "<tr>  <td> Veículo: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("VEICULODS").ToString) & "</td>  "
                ' DTHR_CONDUTA is the only time shown in the conclusion box.
                tbString &= "<td>Data/Hora: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("DTHR_CONDUTA").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr>"
                tbString &= "  <td colspan='2'>Observações Finais: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("OBS_MEDICO").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "</tbody>"
                tbString &= "</table>"
                tbString &= "</td>"
                tbString &= "</tr>"
                tbString &= "</tbody>"
                tbString &= "</table>"
                linhaCount += 1
            Next
        End If
        lit_conclusao.Text = tbString


        ' MOVIMENTAÇÃO DE VEICULOS
        m_DtR.Clear()

        tbString = " "
        linhaCount = 0
        icount = 0
        ' Vehicle boxes are labelled with the row's VEICULOSEQ value, not with a counter. icount
        ' is reset but not read in this section.
        m_DtR = m_Itens.MovVeiculo(OcoCodId.ToString)

        If m_DtR.Rows.Count > 0 Then
            For Each linha As DataRow In m_DtR.Rows
                tbString &= "<table class='tb-vitimas-regulamentacao' border='0' cellpadding='0' cellspacing='0' width='100%'>"
                tbString &= "<tbody>"
                tbString &= "<tr>"
                tbString &= "<td class='numero-vimitas' align='center'> SEQ<p class='numero-vitima'>" & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("VEICULOSEQ").ToString) & "</p></td>"
                tbString &= "<td style='padding:0;'><table class='dados-vitimas' border='0' cellpadding='0' cellspacing='0' width='100%'> "
                tbString &= "<tbody>"
                tbString &= "<tr>"
                tbString &= "<td>Veículo: " & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("VEICULODS").ToString) & "</td> "
                tbString &= " <td>Data/Hora Envio Equipe: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("ENVIOEQUIPEDT").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr>  "
                tbString &= "<td>Dt./Hr. Saída Base: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("SAIDABASEDT").ToString) & "</td> "
                tbString &= "<td>Dt./Hr. Chegada Local:" & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("CHEGADALOCALDT").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr> "
                tbString &= "<td>Dt./Hr. Saída Local: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("SAIDALOCALDT").ToString) & "</td> "
                tbString &= " <td>Dt./Hr. Chegada Destino: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("CHEGADADESTINODT").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "<tr>  "
                ' The "Saída Destino" cell reads RETORNODESTINODT.
                tbString &= "<td>Dt./Hr. Saída Destino: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("RETORNODESTINODT").ToString) & "</td> "
                tbString &= " <td>Dt./Hr. Chegada Base: " & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("CHEGADABASEDT").ToString) & "</td>"
                tbString &= "</tr>"
                tbString &= "</tbody>"
                tbString &= "</table>"
                tbString &= "</td>"
                tbString &= "</tr>"
                tbString &= "</tbody>"
                tbString &= "</table>"
                linhaCount += 1
            Next
        End If
        lit_movVeiculo.Text = tbString

        ' MOVIMENTAÇÃO Ocorrencia
        m_DtR.Clear()

        tbString = " "
        linhaCount = 0
        ' Unlike the earlier sections, all rows go into one table with a single header.
        m_DtR = m_Itens.MovOcorrencia(OcoCodId.ToString)
        If m_DtR.Rows.Count > 0 Then

            ' The table is opened and closed only when rows exist, so an empty result leaves just
            ' the initial space.
            tbString &= " <table class='tabela-regulamentacao' border='0' cellspacing='0' cellpadding='0'>"
            tbString &= "  <thead>"
            ' The first column is empty in both the header and every data row.
            tbString &= "<tr><th></th><th>Efetuado pelo Profissional</th><th>Data / Hora</th><th>Origem</th><th>Destino</th></tr>"
            tbString &= "</thead>"
            For Each linha As DataRow In m_DtR.Rows
                tbString &= " <tr><td></td><td>" & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("EFETUADO").ToString) & "</td>"
                tbString &= "  <td>" & DataHr.FormataDH(m_DtR.Rows(linhaCount).Item("DATA").ToString) & "</td>"
                tbString &= "  <td>" & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("ORIGEM").ToString) & "</td>"
                tbString &= "  <td>" & Server.HtmlEncode(m_DtR.Rows(linhaCount).Item("DESTINO").ToString) & "</td></tr>"
                linhaCount += 1
            Next
            tbString &= "</table>"
        End If
        ' This is the last Literal filled; after it, only the field cleanup remains.
        lit_movOcorrencia.Text = tbString


        ' Empties the occurrence movement table. After the load, DtR refers to this empty table.
        m_DtR.Clear()

        ' Leaves tbString and linhaCount in their starting state. Nothing later in this class
        ' reads them.
        tbString = " "
        linhaCount = 0


    End Sub


End Class
