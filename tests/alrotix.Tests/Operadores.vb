''' <summary>
''' Operators the tests make for themselves, with the password "senha" stored as the login compares
''' it (COMCRIPTO's cipher).
''' </summary>
Public Module Operadores

    Public Const Senha As String = "senha"
    Private ReadOnly sorteio As New Random()

    ''' <summary>Creates an operator and returns its nickname; the id is in UltimoID.</summary>
    Public Function Cria(profissional As String, acessoTP As Integer, Optional ativo As Boolean = True) As String
        UltimoID = sorteio.Next(1000, 2000000000)
        Dim apelido = "t" & UltimoID.ToString
        Banco.Executa("INSERT INTO OperadoresDados (OperadorID, OperadorNM, OperadorApelido, ProfisionalTP, Senha, Logado, RegistroDT, RegAtivo, PerfilCod, AcessoTP) " &
                      "VALUES (@id, @nome, @apelido, @prof, @senha, 0, GETDATE(), @ativo, 1, @acesso)",
                      "@id", UltimoID, "@nome", "TESTE " & apelido.ToUpper, "@apelido", apelido, "@prof", profissional,
                      "@senha", New COMCRIPTO.clsCripto().fctCriptografa(Senha), "@ativo", If(ativo, 1, 0), "@acesso", acessoTP)
        Return apelido
    End Function

    Public Property UltimoID As Integer

    ''' <summary>Signs in on the login page, as a user does; the browser then stands where the site sent it.</summary>
    Public Function Entra(nav As Navegador, apelido As String, Optional senhaDigitada As String = Senha) As String
        nav.Abre("login.aspx")
        Return nav.Clica("lnkEntrar", New Dictionary(Of String, String) From {{"txtUsuario", apelido}, {"txtSenha", senhaDigitada}})
    End Function

End Module
