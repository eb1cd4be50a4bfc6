Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class pesquisa_ocorrencia
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds whichever result table the current step needs. Like every field here, it is recreated
    ''' on each request, so only ViewState carries paging data between postbacks.
    ''' </summary>
    Dim dtt As DataTable
    ''' <summary>
    ''' Collects the HTML rows built by MontaGrid. MontaGrid sets it back to Nothing after copying
    ''' it to the grid.
    ''' </summary>
    Dim str As String = Nothing
    Dim strFiltro As String = Nothing
    ''' <summary>
    ''' First row number passed to the search and count queries when a new search starts.
    ''' </summary>
    Dim nlinha As Integer = 1
    Dim strDataIni As String = Nothing
    Dim strDataFim As String = Nothing
    Dim strTelefoneDDD As String = Nothing
    Dim strTelefoneNM As String = Nothing
    Dim strOperador As String = Nothing
    Dim strOcorrencia As String = Nothing

    ''' <summary>
    ''' The setup runs only on the first GET; postbacks keep control values through view state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then
            ' Without an operator in session, the user is sent to the login page.
            If Session("operadorID1") = "" Then
                Response.Redirect("~/Login.aspx")
            End If

            '----------------- Lista Operador ------------------------'
            dtt = cl_pesquisa.pesq_lista_operador()
            ddl_ListaOperador.DataSource = dtt
            ddl_ListaOperador.DataTextField = "OperadorNM"
            ddl_ListaOperador.DataValueField = "OperadorID"
            ddl_ListaOperador.DataBind()
            ' DataBind has already copied the rows into the dropdown's items, so clearing the
            ' table leaves the list intact.
            dtt.Clear()

            ' Added after binding so the "all operators" entry, value "0", comes last and is
            ' selected by default.
            ddl_ListaOperador.Items.Add(New ListItem("**** TODOS ****", "0"))
            ddl_ListaOperador.SelectedValue = "0"
            '-------------------------------------------------------'

            txt_Fim_Ano.Text = Year(Now)
            txt_Fim_Mes.Text = Month(Now)
            Dim day As Integer = Microsoft.VisualBasic.DateAndTime.Day(Now)
            txt_Fim_Dia.Text = day

            ' The area-code box is prefilled from the DDD key in appSettings.
            txt_telefoneDDD.Text = System.Configuration.ConfigurationManager.AppSettings("DDD")

            lbl_InfoRegistro.Text = ""
            lbl_intNumeroPaginaAtual.Text = "1"
            lnk_depois.Enabled = False
            lnk_antes.Enabled = False
            lbl_InfoRegistro.Text = "Efetue a pesquisa preenchendo as informações acima"

        End If

    End Sub
    ''' <summary>
    ''' Joins the parts year first, as year/month/day, so IsDate and CDate parse them in that order.
    ''' The parts are not padded or checked here; callers test the result with IsDate.
    ''' </summary>
    Public Function Fdata(ByVal strDia As String, ByVal strMes As String, ByVal strAno As String)
        Dim strDataFormatada As String

        strDataFormatada = strAno + "/" + strMes + "/" + strDia

        Return strDataFormatada
    End Function
    ''' <summary>
    ''' Loads the previous page, using the page size and total that the last search saved in
    ''' ViewState. The filters are read again from the controls at click time.
    ''' </summary>
    Protected Sub lnk_antes_Click(sender As Object, e As EventArgs) Handles lnk_antes.Click
        strDataIni = Fdata(txt_Ini_Dia.Text, txt_Ini_Mes.Text, txt_Ini_Ano.Text)
        strDataFim = Fdata(txt_Fim_Dia.Text, txt_Fim_Mes.Text, txt_Fim_Ano.Text)

        ' Rejects text that is not a date, a start after the end, or an end later than now. The
        ' end date parses as midnight, so today passes.
        If Not IsDate(strDataIni) OrElse Not IsDate(strDataFim) OrElse CDate(strDataIni) > CDate(strDataFim) OrElse CDate(strDataFim) > Now Then
            Dim msg As String = "Data Inconsistente !!!"
            System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), "mensagem", "alert('" + msg + "');", True)
            Exit Sub
        End If

        strTelefoneDDD = txt_telefoneDDD.Text
        strTelefoneNM = txt_telefoneNM.Text
        strOcorrencia = txt_NM_Oco.Text
        strOperador = ddl_ListaOperador.SelectedValue

        ' Start row is (page − 2) × size + 1. For example, on page 3 with 10 rows per page, the
        ' start is 11, which is the first row of page 2.
        MontaGrid(cl_pesquisa.busca_pesquisa_ocorrrencia((CInt(lbl_intNumeroPaginaAtual.Text) - 2) * ViewState("intNumeroRegistroPagina") + 1, strTelefoneDDD, strTelefoneNM, strOperador, strDataIni, strDataFim, strOcorrencia))

        If CInt(lbl_intNumeroPaginaAtual.Text) > 1 Then
            Navegacao(CInt(lbl_intNumeroPaginaAtual.Text) - 1)
        Else
            Navegacao(lbl_intNumeroPaginaAtual.Text)
        End If
        InfoRegistro()
    End Sub
    ''' <summary>
    ''' Loads the next page with the same date checks and filters as the search handler.
    ''' </summary>
    Protected Sub lnk_depois_Click(sender As Object, e As EventArgs) Handles lnk_depois.Click
        strDataIni = Fdata(txt_Ini_Dia.Text, txt_Ini_Mes.Text, txt_Ini_Ano.Text)
        strDataFim = Fdata(txt_Fim_Dia.Text, txt_Fim_Mes.Text, txt_Fim_Ano.Text)

        If Not IsDate(strDataIni) OrElse Not IsDate(strDataFim) OrElse CDate(strDataIni) > CDate(strDataFim) OrElse CDate(strDataFim) > Now Then
            Dim msg As String = "Data Inconsistente !!!"
            System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), "mensagem", "alert('" + msg + "');", True)
            Exit Sub
        End If

        strTelefoneDDD = txt_telefoneDDD.Text
        strTelefoneNM = txt_telefoneNM.Text
        strOcorrencia = txt_NM_Oco.Text
        strOperador = ddl_ListaOperador.SelectedValue

        ' Start row is page × size + 1. For example, on page 1 with 10 rows per page, the start is
        ' 11.
        MontaGrid(cl_pesquisa.busca_pesquisa_ocorrrencia(CInt(lbl_intNumeroPaginaAtual.Text) * ViewState("intNumeroRegistroPagina") + 1, strTelefoneDDD, strTelefoneNM, strOperador, strDataIni, strDataFim, strOcorrencia))
        Navegacao(CInt(lbl_intNumeroPaginaAtual.Text) + 1)
        InfoRegistro()
    End Sub
    ''' <summary>
    ''' Builds one table row per occurrence, HTML-encoding every field value and URL-escaping the ID
    ''' in the details link.
    ''' </summary>
    Sub MontaGrid(ByVal dtt As DataTable)
        Dim dtt2 As DataTable
        Dim int As Integer = 0

        For a = 0 To dtt.Rows.Count - 1
            int = 0
            ' Runs one lookup per occurrence row. Any SBV value other than "0" sets the flag for
            ' that row.
            dtt2 = cl_gravador.verifica_existe_SBV(dtt.Rows(a)("OcorrenciaID").ToString)
            For b = 0 To dtt2.Rows.Count - 1
                If Not dtt2.Rows(b)("SBV").ToString = "0" Then
                    int = "1"
                End If
            Next
            dtt2.Clear()
            ' Opens the occurrence details in a lightbox iframe, passing the escaped occurrence
            ' ID.
            str += "<tr><td width='332'>" & System.Web.HttpUtility.HtmlEncode(dtt.Rows(a)("OcorrenciaID").ToString) & "</td><td width='332'>" & System.Web.HttpUtility.HtmlEncode(dtt.Rows(a)("DTHR").ToString) & "</td> <td width='336'>" & System.Web.HttpUtility.HtmlEncode(dtt.Rows(a)("OcorrenciaApelido").ToString) & "</td>" & _
                   "<td width='100'>" + System.Web.HttpUtility.HtmlEncode(dtt.Rows(a)("telefoneDDD").ToString) & " " & System.Web.HttpUtility.HtmlEncode(dtt.Rows(a)("telefoneNM").ToString) & "</td><td width='40'><a href='javascript:;' alt='Ficha Atendimento' OnClick=javascript:lightbox('iframe.1280.740','ficha-ocorrencia.aspx?ocorrenciaID=" & Uri.EscapeDataString(dtt.Rows(a)("OcorrenciaID").ToString) & "');><i class='icone ico-vizualizar'></i></a></td><td width='40'>"

            If int = 10 Then
                str = str + "<a href='javascript:;' alt='Gravação' OnClick=javascript:lightbox('iframe.500.300','solicita-gravacao.aspx?ocorrenciaID=" & Uri.EscapeDataString(dtt.Rows(a)("OcorrenciaID").ToString) & "');><i class='icone ico-vizualizar'></i></a></td><td width='40'>"
            Else
                str += " - </td><td width='40'>"
            End If
            str += "-"
            str += "</td></tr>"
        Next

        ' The finished markup goes into the grid control. The field is then cleared for the next
        ' build.
        grid.Text = str
        str = Nothing
        dtt.Clear()
    End Sub
    ''' <summary>
    ''' Stores the page number and recomputes the total pages as the ceiling of total ÷ size. For
    ''' example, 25 records at 10 per page gives 3 pages.
    ''' </summary>
    Sub Navegacao(ByVal intPaginaAtual As Integer)
        lbl_intNumeroPaginaAtual.Text = intPaginaAtual
        lbl_intNumeroPaginaTotal.Text = Math.Ceiling(ViewState("intBuscaTotalRegistros") / ViewState("intNumeroRegistroPagina"))

        ' Previous is enabled only above page 1, and next only below the last page.
        If CInt(lbl_intNumeroPaginaAtual.Text) > 1 Then
            lnk_antes.Enabled = True
        Else
            lnk_antes.Enabled = False
        End If

        If CInt(lbl_intNumeroPaginaAtual.Text) < CInt(lbl_intNumeroPaginaTotal.Text) Then
            lnk_depois.Enabled = True
        Else
            lnk_depois.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Writes the "showing X – Y of N" text. For example, page 3, size 10, total 25 gives 3×10−10+1
    ''' = 21 and min(30, 25) = 25.
    ''' </summary>
    Sub InfoRegistro()
        Dim intNumeroLimite As Integer = CInt(lbl_intNumeroPaginaAtual.Text) * ViewState("intNumeroRegistroPagina")

        If intNumeroLimite > ViewState("intBuscaTotalRegistros") Then
            intNumeroLimite = ViewState("intBuscaTotalRegistros")
        End If

        ' With no results, the page label is set to "0", which also stops the paging buttons from
        ' producing valid ranges.
        If ViewState("intBuscaTotalRegistros") = "0" Then
            lbl_InfoRegistro.Text = "A pesquisa retornou 0 registros"
            lbl_intNumeroPaginaAtual.Text = "0"
        Else
            lbl_InfoRegistro.Text = "Exibindo " & CInt(lbl_intNumeroPaginaAtual.Text) * ViewState("intNumeroRegistroPagina") - ViewState("intNumeroRegistroPagina") + 1 & " - " & intNumeroLimite & " de " & ViewState("intBuscaTotalRegistros") & " Registros"
        End If
    End Sub
    ''' <summary>
    ''' Starts a new search. It reads the page size and the total match count, then renders page 1.
    ''' </summary>
    Protected Sub lnk_pesquisa_Click(sender As Object, e As EventArgs) Handles lnk_pesquisa.Click
        strDataIni = Fdata(txt_Ini_Dia.Text, txt_Ini_Mes.Text, txt_Ini_Ano.Text)
        strDataFim = Fdata(txt_Fim_Dia.Text, txt_Fim_Mes.Text, txt_Fim_Ano.Text)

        If Not IsDate(strDataIni) OrElse Not IsDate(strDataFim) OrElse CDate(strDataIni) > CDate(strDataFim) OrElse CDate(strDataFim) > Now Then
            Dim msg As String = "Data Inconsistente !!!"
            System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, Page.GetType(), "mensagem", "alert('" + msg + "');", True)
            Exit Sub
        End If

        strTelefoneDDD = txt_telefoneDDD.Text
        strTelefoneNM = txt_telefoneNM.Text
        strOcorrencia = txt_NM_Oco.Text
        strOperador = ddl_ListaOperador.SelectedValue

        dtt = cl_geral.intNumeroRegistroPagina()
        ' The page size comes from a settings table and is kept in ViewState for the paging
        ' handlers.
        ViewState("intNumeroRegistroPagina") = CInt(dtt.Rows(0)("valor"))
        dtt.Clear()

        ' Counts all matches with the same filters so Navegacao and InfoRegistro can compute pages
        ' and ranges.
        dtt = cl_pesquisa.intBuscaTotalRegistros(nlinha, strTelefoneDDD, strTelefoneNM, strOperador, strDataIni, strDataFim, strOcorrencia)
        ViewState("intBuscaTotalRegistros") = CInt(dtt.Rows(0)("valor"))

        dtt.Clear()

        ' Must run after both ViewState values are set, because Navegacao divides by them.
        Navegacao(1)
        dtt = cl_pesquisa.busca_pesquisa_ocorrrencia(nlinha, strTelefoneDDD, strTelefoneNM, strOperador, strDataIni, strDataFim, strOcorrencia)
        MontaGrid(dtt)
        InfoRegistro()
    End Sub

End Class
