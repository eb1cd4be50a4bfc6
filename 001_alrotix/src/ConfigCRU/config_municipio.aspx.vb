Imports System.Configuration

''' <summary>
''' Regional settings page (config_municipio.aspx?conf=municipio): state, municipality and DDD of
''' the installation, saved through Classes.Configura.ConfiguraChaves (ParametrosSistema
''' MUNICIPIO-PADRAO and the Web.config keys EstadoID, MunicipioID, MunicipioNM and DDD). Only a
''' session signed in through autenticaADM may use it.
''' </summary>
Public Class config_municipio
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The summary of the saved settings; MostraAtual fills it on first load and again after a
    ''' successful save.
    ''' </summary>
    Protected WithEvents lbAtual As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlUf As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlMunicipio As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txDDD As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btSalvar As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lbResultado As Global.System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Unauthenticated requests end at the redirect. For the rest, the lists and the DDD box are
    ''' filled only on the first request, so postbacks keep what the user chose and typed.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The redirect stays outside any Try, so its ThreadAbortException is not swallowed.
        If Not ConfigBD.AdministradorAutenticado(Me) Then
            Response.Redirect("autenticaADM.aspx")
        End If

        If Not IsPostBack Then
            MostraAtual()
            txDDD.Text = ConfigurationManager.AppSettings("DDD")
            Try
                Dim ufs As DataTable = Classes.Configura.GetUf()
                ' The sort is set only when the column exists, since sorting a DataView on a
                ' missing column throws; without it the states bind in the order GetUf returns
                ' them.
                If ufs.Columns.Contains("SIGLA_UF") Then
                    ufs.DefaultView.Sort = "SIGLA_UF"
                End If
                ddlUf.DataSource = ufs.DefaultView
                ddlUf.DataBind()
            Catch ex As Exception
                Erro("Não foi possível carregar os estados: " & ex.Message)
            End Try
            ' The placeholders go in after DataBind, which clears the list unless
            ' AppendDataBoundItems is set. They go in even when loading failed, so each list
            ' always starts with an entry of empty value, and btSalvar rejects that value.
            ddlUf.Items.Insert(0, New ListItem("Selecione", ""))
            ddlMunicipio.Items.Insert(0, New ListItem("Selecione o estado", ""))
        End If
    End Sub

    Private Sub MostraAtual()
        lbAtual.Text = HttpUtility.HtmlEncode(ConfigurationManager.AppSettings("MunicipioNM")) &
            " (código " & HttpUtility.HtmlEncode(ConfigurationManager.AppSettings("MunicipioID")) &
            ", estado " & HttpUtility.HtmlEncode(ConfigurationManager.AppSettings("EstadoID")) &
            ", DDD " & HttpUtility.HtmlEncode(ConfigurationManager.AppSettings("DDD")) & ")"
    End Sub

    Protected Sub ddlUf_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlUf.SelectedIndexChanged
        lbResultado.Text = ""
        ' Cleared first so municipalities of the previously chosen state never remain; an empty
        ' value means the placeholder was chosen, and then only the prompt to pick a state is
        ' left.
        ddlMunicipio.Items.Clear()
        If ddlUf.SelectedValue <> "" Then
            Try
                Dim municipios As DataTable = Classes.Configura.GetMunicipio(ddlUf.SelectedValue)
                If municipios.Columns.Contains("NM_CIDADE") Then
                    municipios.DefaultView.Sort = "NM_CIDADE"
                End If
                ddlMunicipio.DataSource = municipios.DefaultView
                ddlMunicipio.DataBind()
            Catch ex As Exception
                Erro("Não foi possível carregar os municípios: " & ex.Message)
            End Try
            ddlMunicipio.Items.Insert(0, New ListItem("Selecione", ""))
        Else
            ddlMunicipio.Items.Insert(0, New ListItem("Selecione o estado", ""))
        End If
    End Sub

    ''' <summary>
    ''' Checks run in this order and each failure stops the save: state, municipality, DDD, and only
    ''' then the state lookup, so nothing is written on invalid input.
    ''' </summary>
    Protected Sub btSalvar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSalvar.Click
        Dim uf As String = ddlUf.SelectedValue
        Dim municipioID As String = ddlMunicipio.SelectedValue
        Dim ddd As String = txDDD.Text.Trim()

        If uf = "" Then
            Erro("Selecione o estado.")
            Exit Sub
        End If
        If municipioID = "" Then
            Erro("Selecione o município.")
            Exit Sub
        End If
        ' Two or three digits after trimming: "19" and " 011 " pass, while "1", "1234" and "1-9"
        ' fail.
        If Not Text.RegularExpressions.Regex.IsMatch(ddd, "^[0-9]{2,3}$") Then
            Erro("Informe o DDD (2 ou 3 dígitos).")
            Exit Sub
        End If

        Dim estadoID As String
        Try
            ' Any exception from the lookup is reported as the state not being found, and the save
            ' is skipped.
            estadoID = Classes.Configura.GetUfCod(uf)
        Catch ex As Exception
            Erro("Estado " & uf & " não encontrado.")
            Exit Sub
        End Try

        ' The municipality id is the selected item's value and its name is the item's text;
        ' ConfiguraChaves reports success through its Boolean result.
        If Classes.Configura.ConfiguraChaves(estadoID, municipioID, ddlMunicipio.SelectedItem.Text, ddd) Then
            lbResultado.CssClass = "ok"
            lbResultado.Text = "Configuração salva: " & HttpUtility.HtmlEncode(ddlMunicipio.SelectedItem.Text) & " - " & HttpUtility.HtmlEncode(uf) & ", DDD " & HttpUtility.HtmlEncode(ddd) & "."
            MostraAtual()
        Else
            Erro("Não foi possível salvar a configuração.")
        End If
    End Sub

    ''' <summary>
    ''' Encodes the whole message, so texts that embed uf or an exception message raw are still
    ''' shown as text.
    ''' </summary>
    Private Sub Erro(ByVal mensagem As String)
        lbResultado.CssClass = "erro"
        lbResultado.Text = HttpUtility.HtmlEncode(mensagem)
    End Sub

End Class
