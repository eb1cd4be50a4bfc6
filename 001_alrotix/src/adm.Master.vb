Imports System.Data.Common
Imports System.Web.UI

Partial Public Class adm
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' Serves as the admin master page and also as a set of shared data-access routines for
    ''' operator records. Each page load, postbacks included, checks that the session's operator is
    ''' still the one registered under its nickname in application state and has access type 1,
    ''' sending the user to the login page otherwise, and then fills the header labels. The shared
    ''' functions build parameterized commands through AdicionaParametro and run them via
    ''' Acesso_Dados. Seleciona_Codigo_Operador hands out new operator IDs from a counter row in
    ''' ParametrosGerais.
    ''' </summary>
    Dim dr As DataTable
    ''' <summary>
    ''' Holds the nickname found for the session operator; it stays Nothing when the ID lookup
    ''' returns no rows, and that value is still passed to UsuarioSeleciona further down.
    ''' </summary>
    Dim strUsuario As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Checks run on every load, including postbacks.
        Dim dt As DataTable
        Dim strIP As String
        If CStr(Session("OperadorID1")) = "" Then Response.Redirect("~/Login.aspx")
        If Not Session("OperadorID1").ToString = "" Then
            dr = usuario_seleciona.UsuarioSelecionaID(Session("OperadorID1"))
            If dr.Rows.Count > 0 Then
                strUsuario = dr.Rows(0).Item("OperadorApelido")
                dr.Clear()
                Try
                    ' Application state keeps one session token per nickname. If another login
                    ' under the same nickname replaced it, this session is dropped. Any exception,
                    ' such as a missing session or application entry, is handled the same way as a
                    ' mismatch.
                    If Not Session("sessaoUsuario").ToString = Application.Item(strUsuario).ToString Then
                        Session.Remove("OperadorID1")
                        Response.Redirect("~/Login.aspx")
                    End If
                Catch ex As Exception
                    Session.Remove("OperadorID1")
                    Response.Redirect("~/Login.aspx")
                End Try
            End If
        End If
        dr = usuario_seleciona.UsuarioSeleciona(strUsuario)
        ' Reads the first returned row, so the user lookup must find the operator. Only operators
        ' whose AcessoTP converts to 1 may stay on pages that use this master.
        If Not Convert.ToInt32(dr.Rows(0)("AcessoTP")) = 1 Then Response.Redirect("~/Login.aspx")
        lbl_Regiao.Text = System.Configuration.ConfigurationManager.AppSettings("MunicipioNM")
        dr = usuario_seleciona.UsuarioSelecionaID(Session("OperadorID1"))
        lbl_operador.Text = dr.Rows(0).Item("OperadorApelido").ToString
        dr.Clear()

        dt = geral.geral_versao
        lbl_Versao.Text = dt.Rows(0).Item("Valor")
        dt.Clear()

        strIP = Request.ServerVariables("HTTP_X_FORWARDED_FOR")
        ' In VB, comparing Nothing with "" yields True, so either test alone covers a missing
        ' header. REMOTE_ADDR is used only when X-Forwarded-For gives nothing.
        If strIP = "" Or strIP Is Nothing Then
            strIP = Request.ServerVariables("REMOTE_ADDR")
        End If
        lbl_ip.Text = strIP

        dt = geral.geral_ultimo_acesso(Session("OperadorID1"))
        ' Shows the second returned row, not the first, so at least two rows are needed; with zero
        ' or one row a dash is shown.
        If dt.Rows.Count > 1 Then
            lbl_ultimoacesso.Text = dt.Rows(1).Item("dt_ultimoacesso")
        Else
            lbl_ultimoacesso.Text = " - "
        End If
        dt.Clear()
    End Sub

    Protected Sub lnk_sair_Click(sender As Object, e As EventArgs) Handles lnk_sair.Click
        Dim script As String

        ' Logging out is refused while the session holds a non-empty OcorrenciaID, and a browser
        ' alert is shown instead. CStr of a missing entry gives "", which counts as no open
        ' occurrence.
        If CStr(Session("OcorrenciaID")) = "" Then
            sair.Sair(Session("OperadorID1"))
            Session.Clear()
            Response.Redirect("~/Administrativo/Default.aspx")
        Else
            script = "Ocorrência Aberta !!!"
            ScriptManager.RegisterClientScriptBlock(Me.Page, Page.GetType, "mensagem", "alert('" & script & "');i=0", True)
        End If
    End Sub

    Public Shared Function ro_Cadastro_Lista_Operador(ByVal usuarioID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand
        ' Leaves out IDs 90 through 100, the range that Seleciona_Codigo_Operador skips, and the
        ' caller's own ID.
        cmd.CommandText = "SELECT OperadorNM,OperadorID From OperadoresDados Where (OperadorId <90 or OperadorId>100) and OperadorID<>@usuarioID order by OperadorNM"
        AdicionaParametro(cmd, "@usuarioID", usuarioID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function ro_Cadastro_Lista_Perfil() As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT * From CA_Perfil order by PerfilNM"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function ro_Cadastro_Lista_Tipo_Profissional() As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT ProfissionalDS,ProfissionalTP From ProfissionalTP where regativo='1' AND (ProfissionalExibe='O' or ProfissionalExibe='D') order by ProfissionalDS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function ro_Info_Operador(ByVal operadorID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand

        cmd.CommandText = "SELECT * From OperadoresDados where OperadorID=@operadorID"
        AdicionaParametro(cmd, "@operadorID", operadorID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function ro_Atualiza_Operador(ByVal operadorID As String, ByVal operadorNM As String, ByVal operadorApelido As String, ByVal profissionalTP As String, ByVal registroDT As String, ByVal perfilID As String, ByVal acessoTP As String, ByVal regAtivo As String) As Integer
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand

        cmd.CommandText = "Update OperadoresDados Set OperadorNM= @operadorNM, OperadorApelido=@operadorApelido, ProfisionalTP=@profissionalTP, RegistroDT=@registroDT, RegAtivo=@regAtivo, PerfilCod=@perfilID, AcessoTP=@acessoTP where OperadorID=@operadorID"
        AdicionaParametro(cmd, "@operadorNM", operadorNM)
        AdicionaParametro(cmd, "@operadorApelido", operadorApelido)
        AdicionaParametro(cmd, "@profissionalTP", profissionalTP)
        AdicionaParametro(cmd, "@registroDT", registroDT)
        AdicionaParametro(cmd, "@regAtivo", regAtivo)
        AdicionaParametro(cmd, "@perfilID", perfilID)
        AdicionaParametro(cmd, "@acessoTP", acessoTP)
        AdicionaParametro(cmd, "@operadorID", operadorID)
        ' Returns whatever ExecuteNoneQuery reports for the update; a caller can read 0 as meaning
        ' no operator had that ID.
        Return Acesso_Dados.ExecuteNoneQuery(cmd)
    End Function

    Public Shared Function ro_Insere_Operador(ByVal operadorID As String, ByVal operadorNM As String, ByVal operadorApelido As String, ByVal profissionalTP As String, ByVal registroDT As String, ByVal perfilID As String, ByVal acessoTP As String, ByVal strSenha As String, ByVal regAtivo As String) As Integer
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand

        ' New operators always start with Logado set to 0. The ID is supplied by the caller,
        ' normally from Seleciona_Codigo_Operador.
        cmd.CommandText = "Insert into OperadoresDados(OperadorID,OperadorNM,OperadorApelido,ProfisionalTP,Senha,Logado,RegistroDT,RegAtivo,PerfilCod,AcessoTP) values(@operadorID,@operadorNM,@operadorApelido,@profissionalTP,@senha,0,@registroDT,@regAtivo,@perfilID,@acessoTP)"
        AdicionaParametro(cmd, "@operadorID", operadorID)
        AdicionaParametro(cmd, "@operadorNM", operadorNM)
        AdicionaParametro(cmd, "@operadorApelido", operadorApelido)
        AdicionaParametro(cmd, "@profissionalTP", profissionalTP)
        AdicionaParametro(cmd, "@senha", strSenha)
        AdicionaParametro(cmd, "@registroDT", registroDT)
        AdicionaParametro(cmd, "@regAtivo", regAtivo)
        AdicionaParametro(cmd, "@perfilID", perfilID)
        AdicionaParametro(cmd, "@acessoTP", acessoTP)
        Return Acesso_Dados.ExecuteNoneQuery(cmd)
    End Function

    Public Shared Function Seleciona_Codigo_Operador() As Integer
        Dim cmd As DbCommand
        Dim ID As Integer
        Dim dt As DataTable
        Dim atual As Integer

        cmd = Acesso_Dados.CreateCommand

        ' Reads the counter and writes back the next value only where the counter still equals the
        ' value read. If another caller moved it in between, zero rows change and the loop reads
        ' again.
        Do
            cmd.CommandText = "SELECT OperadorID From ParametrosGerais"
            dt = Acesso_Dados.ExecuteReader(cmd)

            atual = dt.Rows(0).Item("OperadorID")
            ID = atual + 1
            ' Jumps over the 90–100 block: with atual 89, ID becomes 90 and then 101, and the
            ' counter row goes from 89 to 101.
            If ID = 90 Then ID = 101
            dt.Clear()

            cmd.CommandText = "Update ParametrosGerais set OperadorId=" & CStr(ID) & " where OperadorId=" & CStr(atual)
        Loop Until Acesso_Dados.ExecuteNoneQuery(cmd) > 0

        Return ID
    End Function

    Public Shared Function Verifica_Existe(ByVal apelidoNM As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand
        ' An empty result means no operator uses the nickname yet; this is the lookup for a
        ' duplicate before inserting or renaming.
        cmd.CommandText = "SELECT * From operadoresdados where  operadorapelido = @apelidoNM"
        AdicionaParametro(cmd, "@apelidoNM", apelidoNM)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Private Shared Sub AdicionaParametro(ByVal cmd As DbCommand, ByVal nome As String, ByVal valor As Object)
        Dim p As DbParameter = cmd.CreateParameter()
        p.ParameterName = nome
        ' Nothing becomes DBNull.Value so a missing argument is sent as SQL NULL rather than
        ' leaving the parameter without a value.
        p.Value = If(valor Is Nothing, DBNull.Value, valor)
        cmd.Parameters.Add(p)
    End Sub
End Class
