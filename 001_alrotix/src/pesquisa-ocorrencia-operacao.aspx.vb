''' <summary>
''' Searches occurrence records by date range, phone, operator and occurrence text, and shows the
''' matches as paged HTML table rows. The search button checks the dates, stores the page size and
''' total match count in ViewState, and then loads the first page. The previous and next links
''' rebuild the same filters from the form fields, because the page's own fields are reset on every
''' request. They then compute the first row of the target page from the current page label and the
''' ViewState values. MontaGrid fills the grid, Navegacao updates the page labels and links, and
''' InfoRegistro writes the range summary, so a search must run before the paging links can work.
''' </summary>
Public Class pesquisa_ocorrencia_operacao
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Scratch table reused for each query result and cleared once its data has been used.
    ''' </summary>
    Dim dtt As DataTable
    ''' <summary>
    ''' Collects the HTML row markup in MontaGrid and is reset to Nothing after it is written to the
    ''' grid.
    ''' </summary>
    Dim str As String = Nothing
    Dim strFiltro As String = Nothing
    ''' <summary>
    ''' Starting row number for the search's first page, where 1 is the first matching record.
    ''' </summary>
    Dim nlinha As Integer = 1

    Dim strDataIni As String = Nothing
    Dim strDataFim As String = Nothing
    Dim strTelefoneDDD As String = Nothing
    Dim strTelefoneNM As String = Nothing
    Dim strOperador As String = Nothing
    Dim strOcorrencia As String = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            ' A missing or empty operadorID1 query value sends the user to the login page before
            ' any data is loaded.
            If Request.QueryString("operadorID1") = "" Then

                Response.Redirect("~/Login.aspx")

            End If

            dtt = cl_pesquisa.pesq_lista_operador()

            ddl_ListaOperador.DataSource = dtt
            ddl_ListaOperador.DataTextField = "OperadorNM"
            ddl_ListaOperador.DataValueField = "OperadorID"
            ddl_ListaOperador.DataBind()
            ' DataBind has already copied the rows into list items, so clearing the table leaves
            ' the dropdown filled.
            dtt.Clear()
            ' Appends an "all operators" option with value 0 after the bound operators and makes
            ' it the default filter.
            ddl_ListaOperador.Items.Add(New System.Web.UI.WebControls.ListItem("**** TODOS ****", "0"))
            ddl_ListaOperador.SelectedValue = "0"

            ' The end date defaults to today's year, month and day, while the start date fields
            ' stay empty.
            txt_Fim_Ano.Text = Year(Now)
            txt_Fim_Mes.Text = Month(Now)
            txt_Fim_Dia.Text = Microsoft.VisualBasic.DateAndTime.Day(Now)

            'telefone fixo 
            txt_telefoneDDD.Text = System.Configuration.ConfigurationManager.AppSettings("DDD")

            lbl_InfoRegistro.Text = ""

            lbl_intNumeroPaginaAtual.Text = "1"
            lnk_depois.Enabled = False
            lnk_antes.Enabled = False


            lbl_InfoRegistro.Text = "Efetue a pesquisa preenchendo as informações acima"

        End If
    End Sub
    ''' <summary>
    ''' Joins the parts as year/month/day, so day "5", month "3" and year "Y" give "Y/3/5", which
    ''' IsDate and CDate then parse.
    ''' </summary>
    Function Fdata(strDia As String, strMes As String, strAno As String)
        Fdata = strAno & "/" & strMes & "/" & strDia
    End Function

    Protected Sub lnk_antes_Click(sender As Object, e As EventArgs) Handles lnk_antes.Click

        strDataIni = Fdata(txt_Ini_Dia.Text, txt_Ini_Mes.Text, txt_Ini_Ano.Text)
        strDataFim = Fdata(txt_Fim_Dia.Text, txt_Fim_Mes.Text, txt_Fim_Ano.Text)

        ' Rejects dates that don't parse, a start later than the end, or an end later than the
        ' current moment, and shows an alert instead of querying.
        If Not IsDate(strDataIni) OrElse Not IsDate(strDataFim) OrElse CDate(strDataIni) > CDate(strDataFim) OrElse CDate(strDataFim) > Now Then

            Dim MyScript As String = "Data Inconsistente !!!"

            ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType, "mensagem", "alert('" + MyScript + "');", True)
            Exit Sub

        End If

        strTelefoneDDD = txt_telefoneDDD.Text
        strTelefoneNM = txt_telefoneNM.Text
        strOcorrencia = txt_NM_Oco.Text

        strOperador = ddl_ListaOperador.SelectedValue

        ' The first row of the previous page is (current − 2) × page size + 1, so page 3 at 10 per
        ' page gives (3−2)×10+1 = 11, the start of page 2.
        MontaGrid(cl_pesquisa.busca_pesquisa_ocorrrencia((CInt(lbl_intNumeroPaginaAtual.Text) - 2) * ViewState("intNumeroRegistroPagina") + 1, strTelefoneDDD, strTelefoneNM, strOperador, strDataIni, strDataFim, strOcorrencia))
        ' Keeps the page number from dropping below 1.
        If CInt(lbl_intNumeroPaginaAtual.Text) > 1 Then
            Navegacao(CInt(lbl_intNumeroPaginaAtual.Text) - 1)
        Else
            Navegacao(CInt(lbl_intNumeroPaginaAtual.Text))
        End If

        InfoRegistro()
    End Sub

    Protected Sub lnk_depois_Click(sender As Object, e As EventArgs) Handles lnk_depois.Click

        strDataIni = Fdata(txt_Ini_Dia.Text, txt_Ini_Mes.Text, txt_Ini_Ano.Text)
        strDataFim = Fdata(txt_Fim_Dia.Text, txt_Fim_Mes.Text, txt_Fim_Ano.Text)

        If Not IsDate(strDataIni) OrElse Not IsDate(strDataFim) OrElse CDate(strDataIni) > CDate(strDataFim) OrElse CDate(strDataFim) > Now Then

            Dim MyScript As String = "Data Inconsistente !!!"

            ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType, "mensagem", "alert('" + MyScript + "');", True)
            Exit Sub

        End If

        strTelefoneDDD = txt_telefoneDDD.Text
        strTelefoneNM = txt_telefoneNM.Text
        strOcorrencia = txt_NM_Oco.Text

        strOperador = ddl_ListaOperador.SelectedValue

        ' The first row of the next page is current × page size + 1, so page 2 at 10 per page
        ' gives 21, the start of page 3.
        MontaGrid(cl_pesquisa.busca_pesquisa_ocorrrencia(CInt(lbl_intNumeroPaginaAtual.Text) * ViewState("intNumeroRegistroPagina") + 1, strTelefoneDDD, strTelefoneNM, strOperador, strDataIni, strDataFim, strOcorrencia))

        ' Only advances the page label after the rows for that page have been loaded.
        Navegacao(CInt(lbl_intNumeroPaginaAtual.Text) + 1)
        InfoRegistro()
    End Sub
    Sub MontaGrid(ByVal dtt As DataTable)

        For i As Integer = 0 To dtt.Rows.Count - 1
            str = str & "<tr><td width='332'>" & Server.HtmlEncode(dtt.Rows(i)("OcorrenciaID").ToString) & _
                "</td><td width='332'>" & Server.HtmlEncode(dtt.Rows(i)("DTHR").ToString) & "</td> <td width='336'>" & Server.HtmlEncode(dtt.Rows(i)("OcorrenciaApelido").ToString) & _
                "</td><td width='100'>" & Server.HtmlEncode(dtt.Rows(i)("telefoneDDD").ToString) & " " & Server.HtmlEncode(dtt.Rows(i)("telefoneNM").ToString) & _
                "</td><td width='111'><a class='icone ico-vizualizar' href='ficha-ocorrencia.aspx?ocorrenciaID=" & Server.HtmlEncode(Server.UrlEncode(dtt.Rows(i)("OcorrenciaID").ToString)) & "' alt='Ficha Atendimento'></a></td></tr>"

        Next

        ' Replaces the whole grid content with the new rows in one assignment.
        grid.Text = str
        str = Nothing

        ' Clears the table that was passed in, which is the same object the caller holds.
        dtt.Clear()

    End Sub

    Sub Navegacao(ByVal intPaginaAtual As Integer)

        lbl_intNumeroPaginaAtual.Text = intPaginaAtual

        ' Total pages is the total match count divided by the page size, rounded up, so 25 matches
        ' at 10 per page gives 3.
        lbl_intNumeroPaginaTotal.Text = Math.Ceiling((ViewState("intBuscaTotalRegistros") / ViewState("intNumeroRegistroPagina")))

        If CDbl(lbl_intNumeroPaginaAtual.Text) > 1 Then
            lnk_antes.Enabled = True
        Else
            lnk_antes.Enabled = False
        End If

        ' Next stays enabled only while the current page is below the total, so with zero matches
        ' both links end up disabled.
        If CInt(lbl_intNumeroPaginaAtual.Text) < CInt(lbl_intNumeroPaginaTotal.Text) Then
            lnk_depois.Enabled = True
        Else
            lnk_depois.Enabled = False
        End If

    End Sub
    Sub InfoRegistro()

        ' Last row number shown on this page, capped at the total, so page 3 at 10 per page gives
        ' 30, which is cut down to 25 when there are 25 matches.
        Dim rng As Integer = CInt(lbl_intNumeroPaginaAtual.Text) * ViewState("intNumeroRegistroPagina")
        'Buscando quantidade final de registro para exibição 

        If rng > ViewState("intBuscaTotalRegistros") Then
            rng = ViewState("intBuscaTotalRegistros")
        End If

        ' With no matches, shows a zero-result message and sets the page label to 0.
        If ViewState("intBuscaTotalRegistros") = "0" Then
            lbl_InfoRegistro.Text = "A pesquisa retornou 0 registros"
            lbl_intNumeroPaginaAtual.Text = "0"
            Exit Sub
        End If

        ' The first row shown is page × size − size + 1, so page 3 at 10 per page with 25 matches
        ' reads "Exibindo 21 - 25 de 25 Registros".
        lbl_InfoRegistro.Text = "Exibindo " & ((CInt(lbl_intNumeroPaginaAtual.Text) * ViewState("intNumeroRegistroPagina")) - ViewState("intNumeroRegistroPagina")) + 1 & " - " & rng & " de " & ViewState("intBuscaTotalRegistros") & " Registros"


    End Sub

    Protected Sub lnk_pesquisa_Click(sender As Object, e As EventArgs) Handles lnk_pesquisa.Click

        strDataIni = Fdata(txt_Ini_Dia.Text, txt_Ini_Mes.Text, txt_Ini_Ano.Text)
        strDataFim = Fdata(txt_Fim_Dia.Text, txt_Fim_Mes.Text, txt_Fim_Ano.Text)

        If Not IsDate(strDataIni) OrElse Not IsDate(strDataFim) OrElse CDate(strDataIni) > CDate(strDataFim) OrElse CDate(strDataFim) > Now Then

            Dim MyScript As String = "Data Inconsistente !!!"

            ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType, "mensagem", "alert('" + MyScript + "');", True)
            Exit Sub

        End If

        strTelefoneDDD = txt_telefoneDDD.Text
        strTelefoneNM = txt_telefoneNM.Text
        strOcorrencia = txt_NM_Oco.Text
        strOperador = ddl_ListaOperador.SelectedValue

        'Quantidade de Registro por Página Estático

        dtt = cl_geral.intNumeroRegistroPagina()
        ' The page size comes from the first row's valor column, and the paging arithmetic in
        ' Navegacao and InfoRegistro depends on it being set.
        ViewState("intNumeroRegistroPagina") = CInt(dtt.Rows(0)("valor"))
        dtt.Clear()

        'Buscando a quantidade total de registros retornados apartir do filtro
        dtt = cl_pesquisa.intBuscaTotalRegistros(nlinha, strTelefoneDDD, strTelefoneNM, strOperador, strDataIni, strDataFim, strOcorrencia)
        ' Total match count for the same filters, used to work out the page count and the summary
        ' range.
        ViewState("intBuscaTotalRegistros") = CInt(dtt.Rows(0)("valor"))
        dtt.Clear()

        'buscando pela primeira página
        Navegacao(1)

        'Montando Grid
        dtt = cl_pesquisa.busca_pesquisa_ocorrrencia(nlinha, strTelefoneDDD, strTelefoneNM, strOperador, strDataIni, strDataFim, strOcorrencia)
        ' Loads the first page of rows, starting at row nlinha.
        MontaGrid(dtt)

        'InfoRegistro
        InfoRegistro()

    End Sub

End Class
