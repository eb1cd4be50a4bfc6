' Records a login and checks the current web session. UsuarioSituacao inserts the
' OperadoresLogados row and sets Logado to 1 in one batch. validaLoginUnico and acessoAdmin read
' the operator id from Session("OperadorID1") and turn it into a nickname through
' usuario_seleciona. validaLoginUnico then compares Session("sessaoUsuario") with the Application
' entry keyed by that nickname, while acessoAdmin checks AcessoTP. Application holds one value per
' nickname, so any session holding a different value fails the check.
Imports System.Web

Public Class usuario_situacao
    Public Shared Function UsuarioSituacao(ByVal usuarioID As String) As Integer
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = " insert into OperadoresLogados " + _
                         "(OperadorID, LogDT) " + _
                         "VALUES (@usuarioID,'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        cmd.CommandText += " UPDATE OperadoresDados SET OperadoresDados.Logado = 1 WHERE OperadoresDados.OperadorID=@usuarioID"
        Dim prm = cmd.CreateParameter
        prm.ParameterName = "@usuarioID"
        prm.Value = If(usuarioID, String.Empty)
        cmd.Parameters.Add(prm)
        Return Acesso_Dados.ExecuteNoneQuery(cmd)
    End Function

    ''' <summary>
    ''' Returns True only when this session's sessaoUsuario equals the Application value for the
    ''' operator's nickname. On a mismatch, or when either entry is missing and ToString throws, it
    ''' removes OperadorID1 from the session so later checks find no logged-in operator.
    ''' </summary>
    Public Shared Function validaLoginUnico(ByVal sessOperador As String) As Boolean
        Dim validaUsuario As String
        validaUsuario = Convert.ToString(HttpContext.Current.Session("OperadorID1"))
        If validaUsuario <> String.Empty Then
            Dim Usuario_Busca As DataTable = usuario_seleciona.UsuarioSelecionaID(HttpContext.Current.Session("OperadorID1"))

            If Usuario_Busca.Rows.Count > 0 Then
                Dim operadorApelido As String = Usuario_Busca.Rows(0)("OperadorApelido")
                Usuario_Busca.Clear()
                Try
                    Dim sessaoHttpApp = HttpContext.Current.Session("sessaoUsuario").ToString
                    Dim aplicationHttp = HttpContext.Current.Application(operadorApelido).ToString

                    If sessaoHttpApp = aplicationHttp Then
                        Return True
                    Else
                        HttpContext.Current.Session.Remove("OperadorID1")
                        Return False
                    End If
                Catch ex As Exception
                    HttpContext.Current.Session.Remove("OperadorID1")
                    Return False
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True when the session's operator has AcessoTP 1. It resolves id to nickname, then
    ''' nickname to the active row. An operator made inactive after login finds no active row and
    ''' gets False.
    ''' </summary>
    Public Shared Function acessoAdmin(ByVal sessoperador As String) As Boolean
        Dim validaUsuario As String
        validaUsuario = Convert.ToString(HttpContext.Current.Session("OperadorID1"))
        If validaUsuario <> String.Empty Then
            Dim Usuario_Busca As DataTable = usuario_seleciona.UsuarioSelecionaID(HttpContext.Current.Session("OperadorID1"))
            If Usuario_Busca.Rows.Count > 0 Then
                Dim operadorApelido = Usuario_Busca.Rows(0)("OperadorApelido")
                Usuario_Busca.Clear()
                Usuario_Busca = usuario_seleciona.UsuarioSeleciona(operadorApelido)
                If Usuario_Busca.Rows.Count > 0 AndAlso Convert.ToInt32(Usuario_Busca.Rows(0)("AcessoTP")) = 1 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

End Class
