' Drives the structured-assessment screen for one occurrence. On first load it checks the operator
' session, fills the patient list, the four answer lists and the online-operator list, gates the
' navigation links by access level, builds the results table and reads the stored risk setting.
' lnk_confirma_Click writes every question answer for the selected patient, and CarregaGrid reads
' those answers back as one table row per ficha. Every navigation handler except
' lnk_EnviaPara_Click first calls Grava to save the risk choice, then moves the occurrence or
' redirects. The data-loading steps share the dr field and take the occurrence from
' Session("OcorrenciaID").
Imports COMCRIPTO.Cripto
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports System.Text


Public Class frm_Avaliacao_Estruturada
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Scratch table shared by the data-loading methods. Each one assigns it from a data call
    ''' before reading it and clears it afterwards, so any call that reloads dr overwrites what an
    ''' earlier step left there.
    ''' </summary>
    Dim dr As DataTable
    ''' <summary>
    ''' Questionnaire id passed to lista_alternativa_pergunta and to every registra_avaliacao call;
    ''' nothing in this class changes it.
    ''' </summary>
    Dim QuestionarioID As Integer = 36

    ''' <summary>
    ''' Runs the full setup only on the first request. Later postbacks only rebuild the results
    ''' table, because rows added in code to an ASP.NET Table are not kept in view state and would
    ''' otherwise vanish.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Page.IsPostBack = False Then

            ' Disables the save link in the browser as soon as it is clicked, so a double click
            ' cannot post the save twice.
            lnk_confirma.Attributes.Add("onclick", "this.disabled='true';")
            ' Every data call below takes Session("OperadorID1"), so a missing operator goes to
            ' login; Response.Redirect ends the request, and nothing after it runs.
            If Session("OperadorID1") = Nothing Then
                Response.Redirect("login.aspx")
                Exit Sub
            End If

            ' A numeric OcorrenciaID in the query string replaces the session value; anything else
            ' keeps the occurrence already in session.
            If IsNumeric(Request("OcorrenciaID")) Then Session("OcorrenciaID") = Request("OcorrenciaID")
            ' Copy kept in view state so the exit handlers can still build the OcorrenciaPost
            ' redirect after they have emptied Session("OcorrenciaID").
            ViewState("OcorrenciaIDPost") = Session("OcorrenciaID")
            ' Same client-side double-click guard for each navigation link.
            lnk_paciente.Attributes.Add("onclick", "this.disabled='true';")
            lnk_conclusao.Attributes.Add("onclick", "this.disabled='true';")
            lnk_conduta.Attributes.Add("onclick", "this.disabled='true';")
            lnk_solicitante.Attributes.Add("onclick", "this.disabled='true';")
            lnk_Espera.Attributes.Add("onclick", "this.disabled='true';")
            lnk_Fila.Attributes.Add("onclick", "this.disabled='true';")
            lnk_Encerramento.Attributes.Add("onclick", "this.disabled='true';")
            lnk_EnviaPara.Attributes.Add("onclick", "this.disabled='true';")

            ' Assumes the operator lookup returns at least one row. ProfisionalTP is kept in view
            ' state for the closing check in lnk_Encerramento_Click.
            dr = ocorrencia_controle.controle_VerificaTPProf(Session("OperadorID1"))
            ViewState("ProfissionalTP") = dr.Rows(0).Item("ProfisionalTP").ToString
            dr.Clear()

            TratamentoDuploClick()

            txt_NumOco.Text = Session("OcorrenciaID")

            'CARREGA DROPDOWNLIST  PACIENTE
            dr = listas_selecao.lista_Vitima(Session("OcorrenciaID"))
            ' Builds each label from the name, the optional age with its unit, and the sex,
            ' skipping null parts. For example, VitimaNM "abc", Idade 34, IdadeTPDS "anos" and
            ' Sexo "F" become "ABC -- 34 ANOS -- FEMININO" after UCase. Sex values other than "M"
            ' or "F" add nothing. Each item's value is VitimaID.
            For I = 0 To dr.Rows.Count - 1
                Dim strPaciente As String = ""
                strPaciente = dr.Rows(I).Item("VitimaNM").ToString
                If Not IsDBNull(dr.Rows(I).Item("Idade")) Then
                    strPaciente += " -- " & dr.Rows(I).Item("Idade") & " " & dr.Rows(I).Item("IdadeTPDS").ToString
                End If
                If Not IsDBNull(dr.Rows(I).Item("Sexo")) Then
                    If dr.Rows(I).Item("Sexo").ToString = "M" Then
                        strPaciente += " -- MASCULINO"
                    ElseIf dr.Rows(I).Item("Sexo").ToString = "F" Then
                        strPaciente += " -- FEMININO"
                    End If
                End If


                ddl_Paciente.Items.Add(New System.Web.UI.WebControls.ListItem(UCase(strPaciente), dr.Rows(I).Item("VitimaID")))
            Next
            dr.Clear()


            ' Operators returned here fill the forwarding list. lnk_EnviaPara stays enabled only
            ' when at least one is listed, since its handler sends the occurrence to the selected
            ' operator.
            dr = listas_selecao.lista_Operador_OnLine(Session("OperadorID1"))

            ddl_Usuario_Conectado.DataSource = dr
            ddl_Usuario_Conectado.DataTextField = "OperadorApelido"
            ddl_Usuario_Conectado.DataValueField = "OperadorID"
            ddl_Usuario_Conectado.DataBind()

            dr.Clear()

            If ddl_Usuario_Conectado.Items.Count > 0 Then

                lnk_EnviaPara.Enabled = True
            Else
                lnk_EnviaPara.Enabled = False
            End If
            Carrega_Alternativa_Pergunta()

            ' When Session("Pesquisa") is "TRUE", rights are checked in the PESQUISA module,
            ' otherwise in OPERACAO. NivelAcesso must return "E" for the module button, or all
            ' five links are disabled. With that right, each link is checked on its own button
            ' name and disabled unless that check also returns "E".
            If Session("Pesquisa") = "TRUE" Then

                If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnPesquisa", "PESQUISA") <> "E" Then

                    lnk_solicitante.Enabled = False
                    lnk_paciente.Enabled = False
                    lnk_Avalia_Estrut.Enabled = False
                    lnk_conduta.Enabled = False
                    lnk_conclusao.Enabled = False
                Else
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnSolicitante", "PESQUISA") <> "E" Then
                        lnk_solicitante.Enabled = False
                    End If
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnVitima", "PESQUISA") <> "E" Then
                        lnk_paciente.Enabled = False
                    End If
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnAvaliacao", "PESQUISA") <> "E" Then
                        lnk_Avalia_Estrut.Enabled = False
                    End If
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnConclusao", "PESQUISA") <> "E" Then
                        lnk_conclusao.Enabled = False
                    End If
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnConduta", "PESQUISA") <> "E" Then
                        lnk_conduta.Enabled = False
                    End If
                End If
            Else
                If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnOperacao", "OPERACAO") <> "E" Then

                    lnk_solicitante.Enabled = False
                    lnk_paciente.Enabled = False
                    lnk_Avalia_Estrut.Enabled = False
                    lnk_conduta.Enabled = False
                    lnk_conclusao.Enabled = False
                Else
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnSolicitante", "OPERACAO") <> "E" Then
                        lnk_solicitante.Enabled = False
                    End If
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnVitima", "OPERACAO") <> "E" Then
                        lnk_paciente.Enabled = False
                    End If
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnAvaliacao", "OPERACAO") <> "E" Then
                        lnk_Avalia_Estrut.Enabled = False
                    End If
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnConclusao", "OPERACAO") <> "E" Then
                        lnk_conclusao.Enabled = False
                    End If
                    If nivel_acesso.NivelAcesso(Session("OperadorID1"), "btnConduta", "OPERACAO") <> "E" Then
                        lnk_conduta.Enabled = False
                    End If
                End If
            End If

            ' Must run before the risk read below. CarregaGrid reassigns and clears the shared dr,
            ' so swapping the order would lose the risk row.
            CarregaGrid(ddl_Paciente.SelectedValue)


            ' Assumes the risk query returns a row. The stored RISCOCOD is inverted into view
            ' state: 0 becomes 1, and any other value becomes 0.
            dr = avaliacao.seleciona_avaliacao_risco(Session("ocorrenciaID"))



            If dr.Rows(0).Item("RISCOCOD").ToString = 0 Then

                ViewState("RISCOCOD") = 1
            Else
                ViewState("RISCOCOD") = 0
            End If

            ' A stored Risco_Comprovado of 90 leaves the risk list unselected and records "90".
            ' Any other value is selected in the list and recorded, so Grava can compare the
            ' user's later choice against it.
            If (dr.Rows(0).Item("Risco_Comprovado").ToString <> 90) Then

                chk_classificarisco.SelectedValue = (dr.Rows(0).Item("Risco_Comprovado").ToString())
                ViewState("Risco_Comprovado") = dr.Rows(0).Item("Risco_Comprovado").ToString()
            Else
                ViewState("Risco_Comprovado") = "90"

            End If
        Else
            CarregaGrid(ddl_Paciente.SelectedValue)
        End If

    End Sub

    ''' <summary>
    ''' Registers the jQuery input masks for the pressure and temperature boxes, choosing the
    ''' initial-pressure mask by current length. Text longer than five characters, such as "120/80",
    ''' gets '999/9?99'. Shorter text gets '99/99?9', which switches to '999/99?9' once complete.
    ''' The part after '?' is optional. The key "xs1" is also used by lnk_confirma_Click for its
    ''' mask script.
    ''' </summary>
    Protected Sub txPAchange(ByVal sender As Object, ByVal e As EventArgs)

        Dim jquery As New StringBuilder
        jquery.AppendLine(" $(document).ready(function () {")

        If (Me.txt_PA_Inicial.Text.Length > 5) Then
            jquery.AppendLine(" $('#txt_PA_Inicial').mask('999/9?99'); ")
        Else
            jquery.AppendLine(" $('#txt_PA_Inicial').mask('99/99?9', { completed: function () { this.mask('999/99?9'); }}); ")
        End If

        jquery.AppendLine("$('#txt_PA_Final').mask('99/?99'); ")
        jquery.AppendLine("$('#txt_Temperatura').mask('99,9'); ")
        jquery.AppendLine("});")

        ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "xs1", jquery.ToString, True)
    End Sub


    ''' <summary>
    ''' Rebuilds tb_avaliacao with one row per ficha returned for the occurrence and the patient
    ''' selected in ddl_Paciente. Each row has thirteen cells: the environment letter, then the
    ''' chosen alternative text for questions 202 to 205, then PERGUNTATX for 206, 208, 214, 209,
    ''' 210, 211, 212 and 213, in that column order. Each seleciona_resposta call is expected to
    ''' return a row; only the 214 lookup has a fallback.
    ''' </summary>
    Private Sub CarregaGrid(ByVal VitimaID As String)
        ' Clearing first stops rows from piling up when the method runs twice in one request, as
        ' when a postback handler calls it again after Page_Load.
        tb_avaliacao.Rows.Clear()
        Dim var_P01 As System.Web.UI.WebControls.TableCell
        Dim var_P02 As System.Web.UI.WebControls.TableCell
        Dim var_P03 As System.Web.UI.WebControls.TableCell
        Dim var_P04 As System.Web.UI.WebControls.TableCell
        Dim var_P05 As System.Web.UI.WebControls.TableCell
        Dim var_P06 As System.Web.UI.WebControls.TableCell
        Dim var_P07 As System.Web.UI.WebControls.TableCell
        Dim var_P08 As System.Web.UI.WebControls.TableCell
        Dim var_P09 As System.Web.UI.WebControls.TableCell
        Dim var_P10 As System.Web.UI.WebControls.TableCell
        Dim var_P11 As System.Web.UI.WebControls.TableCell
        Dim var_P12 As System.Web.UI.WebControls.TableCell
        Dim var_P14 As System.Web.UI.WebControls.TableCell

        Dim tr As System.Web.UI.WebControls.TableRow


        dr = avaliacao.seleciona_ficha_questionario(Session("ocorrenciaID"), ddl_Paciente.SelectedValue)

        Dim PerguntaID As String
        Dim dr_resposta As DataTable
        For I = 0 To dr.Rows.Count - 1

            tr = New System.Web.UI.WebControls.TableRow

            var_P01 = New System.Web.UI.WebControls.TableCell
            var_P01.Style.Add("width", "60px")
            ' Maps TPAMBIENTEID 1, 2 and 3 to "D", "L" and "T", the same codes as the radio values
            ' 1, 2 and 3 in lnk_confirma_Click. Any other id shows as its raw text.
            Dim strTP As String = dr.Rows(I).Item("TPAMBIENTEID").ToString
            If strTP = 1 Then
                strTP = "D"
            ElseIf strTP = 2 Then
                strTP = "L"
            ElseIf strTP = 3 Then
                strTP = "T"
            End If

            var_P01.Text = strTP
            tr.Cells.Add(var_P01)

            'SITUAÇÃO
            PerguntaID = "202"
            ' Each answer lookup is keyed by occurrence, patient, the row's FichaNM, the question
            ' id and the environment id, so a row shows only its own ficha's answers.
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P02 = New System.Web.UI.WebControls.TableCell
            var_P02.Style.Add("width", "60px")
            ' HtmlEncode keeps answer text from being rendered as markup inside the cell.
            var_P02.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("ALTERNATIVADS").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P02)



            'TIPO DA VÍTIMA QUANDO EXISTIR
            PerguntaID = "203"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P03 = New System.Web.UI.WebControls.TableCell
            var_P03.Style.Add("width", "60px")
            var_P03.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("ALTERNATIVADS").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P03)


            'MECANISMO
            PerguntaID = "204"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P04 = New System.Web.UI.WebControls.TableCell
            var_P04.Style.Add("width", "60px")
            var_P04.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("ALTERNATIVADS").ToString)
            tr.Cells.Add(var_P04)


            'LOCAL DA CENA
            PerguntaID = "205"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)


            var_P05 = New System.Web.UI.WebControls.TableCell
            var_P05.Style.Add("width", "60px")
            var_P05.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("ALTERNATIVADS").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P05)


            PerguntaID = "206"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P06 = New System.Web.UI.WebControls.TableCell
            var_P06.Style.Add("width", "60px")

            ' From question 206 on, the cell shows PERGUNTATX rather than ALTERNATIVADS.
            var_P06.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("PERGUNTATX").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P06)


            PerguntaID = "208"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P07 = New System.Web.UI.WebControls.TableCell
            var_P07.Style.Add("width", "60px")

            var_P07.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("PERGUNTATX").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P07)

            ' Any exception here, such as Rows(0) on an empty result, adds an empty cell instead.
            ' The row then keeps its thirteen cells and the columns stay aligned.
            Try
                PerguntaID = "214"
                dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

                var_P14 = New System.Web.UI.WebControls.TableCell
                var_P14.Style.Add("width", "60px")

                var_P14.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("PERGUNTATX").ToString)
                dr_resposta.Clear()

                tr.Cells.Add(var_P14)
            Catch ex As Exception

                tr.Cells.Add(New System.Web.UI.WebControls.TableCell)
            End Try

            PerguntaID = "209"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P08 = New System.Web.UI.WebControls.TableCell
            var_P08.Style.Add("width", "60px")

            var_P08.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("PERGUNTATX").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P08)

            PerguntaID = "210"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P09 = New System.Web.UI.WebControls.TableCell
            var_P09.Style.Add("width", "60px")

            var_P09.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("PERGUNTATX").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P09)

            PerguntaID = "211"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P10 = New System.Web.UI.WebControls.TableCell
            var_P10.Style.Add("width", "60px")

            var_P10.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("PERGUNTATX").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P10)

            PerguntaID = "212"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P11 = New System.Web.UI.WebControls.TableCell
            var_P11.Style.Add("width", "60px")

            var_P11.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("PERGUNTATX").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P11)

            PerguntaID = "213"
            dr_resposta = avaliacao.seleciona_resposta(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, dr.Rows(I).Item("FichaNM"), PerguntaID, dr.Rows(I).Item("TPAMBIENTEID").ToString)

            var_P12 = New System.Web.UI.WebControls.TableCell
            var_P12.Style.Add("width", "60px")

            var_P12.Text = Server.HtmlEncode(dr_resposta.Rows(0).Item("PERGUNTATX").ToString)
            dr_resposta.Clear()
            tr.Cells.Add(var_P12)


            tb_avaliacao.Rows.Add(tr)

        Next

        dr.Clear()

    End Sub

    ''' <summary>
    ''' Binds ddl_P01 to ddl_P04 to the alternatives of questions 202 to 205 of QuestionarioID. The
    ''' "SELECIONE" item with value "0" is added after DataBind, so it sits last in each list, and
    ''' it is then selected. lnk_confirma_Click resets the lists to this value after saving.
    ''' </summary>
    Public Sub Carrega_Alternativa_Pergunta()

        dr = avaliacao.lista_alternativa_pergunta(QuestionarioID, 202)

        ddl_P01.DataSource = dr
        ddl_P01.DataTextField = "ALTERNATIVADS"
        ddl_P01.DataValueField = "ALTERNATIVAID"
        ddl_P01.DataBind()
        dr.Clear()

        ddl_P01.Items.Add(New System.Web.UI.WebControls.ListItem("SELECIONE", "0"))
        Me.ddl_P01.SelectedValue = 0


        dr = avaliacao.lista_alternativa_pergunta(QuestionarioID, 203)

        ddl_P02.DataSource = dr
        ddl_P02.DataTextField = "ALTERNATIVADS"
        ddl_P02.DataValueField = "ALTERNATIVAID"
        ddl_P02.DataBind()
        dr.Clear()

        ddl_P02.Items.Add(New System.Web.UI.WebControls.ListItem("SELECIONE", "0"))
        Me.ddl_P02.SelectedValue = 0


        dr = avaliacao.lista_alternativa_pergunta(QuestionarioID, 204)

        ddl_P03.DataSource = dr
        ddl_P03.DataTextField = "ALTERNATIVADS"
        ddl_P03.DataValueField = "ALTERNATIVAID"
        ddl_P03.DataBind()
        dr.Clear()
        ddl_P03.Items.Add(New System.Web.UI.WebControls.ListItem("SELECIONE", "0"))
        Me.ddl_P03.SelectedValue = 0


        dr = avaliacao.lista_alternativa_pergunta(QuestionarioID, 205)


        ddl_P04.DataSource = dr
        ddl_P04.DataTextField = "ALTERNATIVADS"
        ddl_P04.DataValueField = "ALTERNATIVAID"
        ddl_P04.DataBind()
        dr.Clear()

        ddl_P04.Items.Add(New System.Web.UI.WebControls.ListItem("SELECIONE", "0"))
        Me.ddl_P04.SelectedValue = 0
    End Sub

    Public Sub TratamentoDuploClick()

    End Sub

    ''' <summary>
    ''' Each navigation link saves the risk choice with Grava before redirecting to its target form.
    ''' Response.Redirect ends the request, so nothing after it runs.
    ''' </summary>
    Protected Sub lnk_solicitante_Click(sender As Object, e As EventArgs) Handles lnk_solicitante.Click
        Grava()

        Response.Redirect("frm_Solicitante.aspx")
    End Sub

    Protected Sub lnk_paciente_Click(sender As Object, e As EventArgs) Handles lnk_paciente.Click
        Grava()
        Response.Redirect("frm_paciente.aspx")
    End Sub

    Protected Sub lnk_conduta_Click(sender As Object, e As EventArgs) Handles lnk_conduta.Click
        Grava()

        Response.Redirect("frm_Conduta.aspx")
    End Sub
    Protected Sub lnk_conclusao_Click(sender As Object, e As EventArgs) Handles lnk_conclusao.Click

        Grava()

        Response.Redirect("frm_Conclusao.aspx")
    End Sub

    ''' <summary>
    ''' Saves the risk, then moves the occurrence with position code 93, tag "EmFila" and the
    ''' txt_MSG text. It then clears the occurrence from the session and returns to frm_Solicitante
    ''' with the id kept in view state. CenaVazio is set to False just above the test, so the
    ''' clearing and redirect always run.
    ''' </summary>
    Protected Sub lnk_Espera_Click(sender As Object, e As EventArgs) Handles lnk_Espera.Click
        Grava()

        Dim CenaVazio As String
        CenaVazio = False

        ocorrencia.Atualiza_PosicaoOcorrencia(Session("OcorrenciaID"), Session("OperadorID1"), Me.txt_MSG.Text, 0, 93, "EmFila")
        If CenaVazio = False Then
            Session("OcorrenciaID") = ""
            Session("CenaQuestionarioID") = Nothing
            Session("Conclusao") = Nothing


            Session.Remove("CenaQuestionarioID")
            Session.Remove("Conclusao")

            Response.Redirect("frm_Solicitante.aspx?OcorrenciaPost=" & ViewState("OcorrenciaIDPost"))
        End If
    End Sub

    ''' <summary>
    ''' Same flow as lnk_Espera_Click, but with position code 94.
    ''' </summary>
    Protected Sub lnk_Fila_Click(sender As Object, e As EventArgs) Handles lnk_Fila.Click
        Grava()

        Dim CenaVazio As String
        CenaVazio = False

        ocorrencia.Atualiza_PosicaoOcorrencia(Session("OcorrenciaID"), Session("OperadorID1"), Me.txt_MSG.Text, 0, 94, "EmFila")
        If CenaVazio = False Then
            Session("OcorrenciaID") = ""
            Session("CenaQuestionarioID") = Nothing
            Session("Conclusao") = Nothing

            Session.Remove("CenaQuestionarioID")
            Session.Remove("Conclusao")

            Response.Redirect("frm_Solicitante.aspx?OcorrenciaPost=" & ViewState("OcorrenciaIDPost"))
        End If
    End Sub

    ''' <summary>
    ''' Saves the risk first, so it is stored even when closing is refused.
    ''' encerramento_validacao.Encerramento returns a pending code, compared here against the
    ''' ErroEncerramento values; only ZERO_ERRO closes the occurrence.
    ''' </summary>
    Protected Sub lnk_Encerramento_Click(sender As Object, e As EventArgs) Handles lnk_Encerramento.Click

        Grava()

        Dim Bloqueio As Boolean

        Dim strMSG As String


        Dim Pendencia As String = encerramento_validacao.Encerramento(Session("OcorrenciaID"), ViewState("ProfissionalTP"))

        ' Closing path: sets position 91, records the phone statistic from the occurrence's first
        ' info row, and registers the CONCLUIR response-time event with the current time.
        If Pendencia = encerramento_validacao.ErroEncerramento.ZERO_ERRO Then
            ocorrencia.Atualiza_PosicaoOcorrencia(Session("OcorrenciaID"), Session("OperadorID1"), "", 0, 91, "Encerramento")

            dr = ocorrencia.Seleciona_Info_Ocorrencia(Session("OcorrenciaID"))

            Call ocorrencia.Estatistica_Telefone(Session("OcorrenciaID"), Session("OperadorID1"), dr.Rows(0).Item("telefoneDDD"), dr.Rows(0).Item("telefoneNM"), dr.Rows(0).Item("LigacaoTPID"))
            dr.Clear()

            Bloqueio = False
            ocorrencia.registraTempoResposta(Session("ocorrenciaID").ToString, Session("operadorID1").ToString, ocorrencia.EventosTempo.NULO, DateTime.Now, ocorrencia.isEquipe.NAO, ocorrencia.typeEventStartEnd.CONCLUIR)
        Else


            ' Each refusal shows its own alert and sets Bloqueio, so the session keeps the
            ' occurrence and the page stays. Bloqueio starts False, the language default, and only
            ' these five codes set it True.
            If Pendencia = encerramento_validacao.ErroEncerramento.ENVIO_PENDENTE Then
                strMSG = "ENVIO DE VEÍCULO PENDENTE. - ENCERRAMENTO NÃO EFETUADO."
                ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "mensagem", "alert('" + strMSG + "');i=0;this.disabled='false';", True)
                Bloqueio = True

            ElseIf Pendencia = encerramento_validacao.ErroEncerramento.VEICULO_VINCULADO Then

                strMSG = "VEÍCULO ENVIADO PERMANECE VINCULADO À OCORRÊNCIA. - ENCERRAMENTO NÃO EFETUADO."
                ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "mensagem", "alert('" + strMSG + "');i=0;this.disabled='false';", True)
                Bloqueio = True

            ElseIf Pendencia = encerramento_validacao.ErroEncerramento.CONCLUSAO_PENDENTE Then

                strMSG = "DESCISÃO TÉCNICA NÃO FINALIZADA."

                ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "mensagem", "alert('" + strMSG + "');i=0;this.disabled='false';", True)

                Bloqueio = True
            ElseIf Pendencia = encerramento_validacao.ErroEncerramento.OPERADOR_NAO_MEDICO Then


                strMSG = "A OCORRÊNCIA SO PODE SER ENCERRADA POR UM PROFISSIONAL MÉDICO"

                ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "mensagem", "alert('" + strMSG + "');i=0;this.disabled='false';", True)

                Bloqueio = True
            ElseIf Pendencia = encerramento_validacao.ErroEncerramento.TIPO_MOTIVO_PENDENTE Then


                strMSG = "OBRIGATÓRIO INFORMAR TIPO E MOTIVO DA OCORRÊNCIA"

                ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "mensagem", "alert('" + strMSG + "');i=0;this.disabled='false';", True)

                Bloqueio = True
            End If
        End If

        ' When not blocked, clears the occurrence keys, DecisaoID included, and returns to
        ' frm_solicitante with the view-state id.
        If Not Bloqueio Then
            Session("OcorrenciaID") = ""
            Session("CenaQuestionarioID") = Nothing
            Session("Conclusao") = Nothing


            Session.Remove("CenaQuestionarioID")
            Session.Remove("Conclusao")
            Session.Remove("DecisaoID")

            Response.Redirect("frm_solicitante.aspx?OcorrenciaPost=" & ViewState("OcorrenciaIDPost"))


        End If

    End Sub

    ''' <summary>
    ''' Forwards the occurrence to the operator picked in ddl_Usuario_Conectado, whose id goes in
    ''' the position argument, together with the txt_MSG text. Unlike the other exits, it does not
    ''' call Grava. Session keys are case-insensitive, so Remove("ocorrenciaid") drops the
    ''' OcorrenciaID entry set to Nothing just above.
    ''' </summary>
    Protected Sub lnk_EnviaPara_Click(sender As Object, e As EventArgs) Handles lnk_EnviaPara.Click
        Call ocorrencia.Atualiza_PosicaoOcorrencia(Session("OcorrenciaID"), Session("OperadorID1"), Me.txt_MSG.Text, 0, ddl_Usuario_Conectado.SelectedValue, "EmFila")
        Session("OcorrenciaID") = Nothing
        Session("CenaQuestionarioID") = Nothing
        Session("Conclusao") = Nothing

        Session.Remove("ocorrenciaid")
        Session.Remove("CenaQuestionarioID")
        Session.Remove("Conclusao")
        Response.Redirect("frm_solicitante.aspx?OcorrenciaPost=" & ViewState("OcorrenciaIDPost"))

    End Sub

    ''' <summary>
    ''' Saves one assessment for the selected patient. It fetches the patient's ficha numbers and,
    ''' for radio choice 1, 2 or 3, takes FichaDistancia, FichaLocal or FichaTransporte. It writes
    ''' that value back with atualiza_ficha and passes it as DetalheCampoPT to every save; with no
    ''' choice, DetalheCampoPT stays Nothing. It then saves questions 202 to 214, resets the inputs,
    ''' rebuilds the table and refreshes the update panels.
    ''' </summary>
    Protected Sub lnk_confirma_Click(sender As Object, e As EventArgs) Handles lnk_confirma.Click
        Dim PerguntaID As String
        Dim AmbienteID As String
        ' The literal "null" is sent as the text for the four list questions; the text questions
        ' send their box content instead.
        Dim QuestionarioOP As String = "null"
        Dim DetalheCampoPT As String = Nothing

        dr = avaliacao.busca_fichaNM(ddl_Paciente.SelectedValue, Session("ocorrenciaID"))

        If rbd_tp_avalicao.SelectedValue = "1" Then
            DetalheCampoPT = dr.Rows(0).Item("FichaDistancia").ToString
            avaliacao.atualiza_ficha("FichaDistancia", DetalheCampoPT, Session("ocorrenciaID"), ddl_Paciente.SelectedValue)
        ElseIf rbd_tp_avalicao.SelectedValue = "2" Then

            DetalheCampoPT = dr.Rows(0).Item("FichaLocal").ToString
            avaliacao.atualiza_ficha("FichaLocal", DetalheCampoPT, Session("ocorrenciaID"), ddl_Paciente.SelectedValue)
        ElseIf rbd_tp_avalicao.SelectedValue = "3" Then

            DetalheCampoPT = dr.Rows(0).Item("FichaTransporte").ToString
            avaliacao.atualiza_ficha("FichaTransporte", DetalheCampoPT, Session("ocorrenciaID"), ddl_Paciente.SelectedValue)
        End If

        dr.Clear()

        ' The four list answers go under AmbienteID "45" with the selected ALTERNATIVAID. A list
        ' left on "SELECIONE" sends "0".
        AmbienteID = "45"
        PerguntaID = "202" 'SITUAÇÃO VÍTIMA
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, ddl_P01.SelectedValue, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)

        AmbienteID = "45"
        PerguntaID = "203" 'TIPO DA VÍTIMA QUANDO EXISTIR
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, ddl_P02.SelectedValue, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)


        AmbienteID = "45"
        PerguntaID = "204" 'MECANISMO
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, ddl_P03.SelectedValue, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)


        AmbienteID = "45"
        PerguntaID = "205" 'LOCAL DA CENA
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, ddl_P04.SelectedValue, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)

        ' Typed measurements go under AmbienteID "46" with alternative 0 and the box text as
        ' QuestionarioOP. Question 207 carries txt_PA_Final.
        AmbienteID = "46"
        PerguntaID = "206"
        QuestionarioOP = txt_PA_Inicial.Text
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, 0, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)

        AmbienteID = "46"
        PerguntaID = "207"
        QuestionarioOP = txt_PA_Final.Text
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, 0, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)


        AmbienteID = "46"
        PerguntaID = "208"
        QuestionarioOP = txt_FC.Text
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, 0, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)


        AmbienteID = "46"
        PerguntaID = "209"
        QuestionarioOP = txt_FR.Text
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, 0, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)


        AmbienteID = "46"
        PerguntaID = "210"
        QuestionarioOP = txt_Glasgow.Text
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, 0, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)


        AmbienteID = "46"
        PerguntaID = "211"
        QuestionarioOP = txt_Temperatura.Text
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, 0, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)


        AmbienteID = "46"
        PerguntaID = "212"
        QuestionarioOP = txt_Glicemia.Text
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, 0, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)


        AmbienteID = "46"
        PerguntaID = "213"
        QuestionarioOP = txt_EscoreTrauma.Text
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, 0, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)

        AmbienteID = "46"
        PerguntaID = "214" 'SATURAÇÃO DE O2
        QuestionarioOP = tx_satO2.Text
        avaliacao.registra_avaliacao(Session("ocorrenciaID"), ddl_Paciente.SelectedValue, QuestionarioID, rbd_tp_avalicao.SelectedValue, AmbienteID, PerguntaID, 0, QuestionarioOP, Session("operadorID1"), DetalheCampoPT)

        ' Clearing the inputs readies the form for another ficha for the same patient.
        ddl_P01.SelectedValue = 0
        ddl_P02.SelectedValue = 0
        ddl_P03.SelectedValue = 0
        ddl_P04.SelectedValue = 0
        txt_EscoreTrauma.Text = ""
        txt_FC.Text = ""
        txt_FR.Text = ""
        txt_Glasgow.Text = ""
        txt_Glicemia.Text = ""
        txt_PA_Final.Text = ""
        txt_PA_Inicial.Text = ""
        tx_satO2.Text = ""
        txt_Temperatura.Text = ""

        ' Rebuilds the table from the database so the new row shows; updt_grid.Update sends it in
        ' the partial postback.
        CarregaGrid(ddl_P01.SelectedValue)

        updt_grid.Update()

        ' A partial postback replaces the panel markup, so these scripts set up the select2 lists,
        ' input masks and scroll pane again.
        Dim JsA As String = ("$(document).ready(function () {$('select').select2();});")
        ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "xs", JsA, True)

        Dim jquery As String = (" $(document).ready(function () { $('#txt_PA_Inicial').mask('99/99?9', { completed: function () { this.mask('999/99?9'); } }); $('#txt_PA_Final').mask('99/?99');$('#txt_Temperatura').mask('99,9');});")
        ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "xs1", jquery, True)

        Dim jquery_textarea As String = " $('.scroll-tb').jScrollPane({ animateTo: true });"
        ScriptManager.RegisterClientScriptBlock(Me.Page, Me.Page.GetType(), "xs2", jquery_textarea, True)

        updt_ddl_sinais.Update()
        updt_questionario.Update()

        ' Sets the link's onclick to this.disabled='false';, in place of the handler added in
        ' Page_Load.
        lnk_confirma.Attributes.Add("onclick", "this.disabled='false';")

    End Sub

    ''' <summary>
    ''' Switching patient rebuilds the table for the new selection and refreshes only its update
    ''' panel.
    ''' </summary>
    Protected Sub ddl_Paciente_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddl_Paciente.SelectedIndexChanged
        CarregaGrid(ddl_Paciente.SelectedValue)
        updt_grid.Update()
    End Sub

    ''' <summary>
    ''' Writes the selected risk for the occurrence when one is chosen. If the value loaded in
    ''' Page_Load is non-empty and differs, a conduct note is added. For example, loaded "90" and
    ''' chosen "1" give the note "Configurado Risco Comprovado (1) ". Choosing the loaded value
    ''' again only repeats the atualiza_risco write.
    ''' </summary>
    Public Sub Grava()

        If chk_classificarisco.SelectedValue <> "" Then
            avaliacao.atualiza_risco(Session("ocorrenciaID"), chk_classificarisco.SelectedValue)

            If ViewState("Risco_Comprovado") <> "" And ViewState("Risco_Comprovado") <> chk_classificarisco.SelectedValue Then

                Dim auxAtendimento As String = "Configurado Risco Comprovado (" + chk_classificarisco.SelectedValue + ") "
                ' ddl_Paciente.Text is the selected VitimaID, since a list control's Text returns
                ' its selected value.
                avaliacao.adiciona_conduta("", txt_NumOco.Text, ddl_Paciente.Text, auxAtendimento)
            End If

        End If
    End Sub

    ''' <summary>
    ''' The risk list is editable only for radio choice "2". The panel is refreshed in both
    ''' branches, so the enabled state reaches the browser.
    ''' </summary>
    Protected Sub rbd_tp_avalicao_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rbd_tp_avalicao.SelectedIndexChanged

        If rbd_tp_avalicao.SelectedValue = "2" Then

            chk_classificarisco.Enabled = True

            updt_risco_comprovado.Update()
        Else

            chk_classificarisco.Enabled = False

            updt_risco_comprovado.Update()
        End If

    End Sub

End Class
