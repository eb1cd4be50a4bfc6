Imports Xunit

''' <summary>
''' The loaded database: version, system rows, operators and the five report procedures.
''' </summary>
Public Class BancoTests

    <Fact>
    Public Sub Banco_carregado_esta_na_versao_e_conectado()
        Assert.True(alrotix.Estrutura.VerificaVersao())
        Assert.True(alrotix.Estrutura.IsAppConectado())
    End Sub

    <Fact>
    Public Sub UsuarioSeleciona_acha_o_administrador_e_nao_um_operador_inativo()
        Dim adm = alrotix.usuario_seleciona.UsuarioSeleciona("admin")
        Assert.Equal(1, adm.Rows.Count)
        ' The stored password is compared with what the same cipher class makes from the plain
        ' text, so this holds only while the seeded admin row was written with that class.
        Assert.Equal(New COMCRIPTO.clsCripto().fctCriptografa("admin"), adm.Rows(0)("Senha").ToString)
        ' Cria returns the nickname it generated for an inactive operator; looking that nickname
        ' up must give no row, so the lookup leaves inactive operators out.
        Dim apelido = Operadores.Cria("MNTDOR", 0, ativo:=False)
        Assert.Equal(0, alrotix.usuario_seleciona.UsuarioSeleciona(apelido).Rows.Count)
    End Sub

    ' As relatorio.aspx calls them: by name, with the period as yyyy-MM-dd text.
    Private Shared Function Executa(procedimento As String, dia As Date) As DataTable
        Using cn As New SqlClient.SqlConnection(Banco.Conexao), cmd As New SqlClient.SqlCommand(procedimento, cn)
            cmd.CommandType = CommandType.StoredProcedure
            ' The same day goes in as both bounds, so each procedure sees a one-day period that
            ' holds the rows made below; the text form leaves the conversion to SQL Server, as on
            ' the page.
            cmd.Parameters.AddWithValue("@datainicial", dia.ToString("yyyy-MM-dd"))
            cmd.Parameters.AddWithValue("@datafinal", dia.ToString("yyyy-MM-dd"))
            cn.Open()
            Dim dt As New DataTable
            ' The reader is loaded in full before the Using block closes the connection.
            dt.Load(cmd.ExecuteReader())
            Return dt
        End Using
    End Function

    Private Shared Function Linhas(dt As DataTable) As String
        ' Each row becomes first column "=" second column, in the order returned. For example,
        ' rows ("FEMININO", 2) and ("TOTAL", 3) give "FEMININO=2; TOTAL=3". The assertions
        ' therefore also pin the row order, with the total last.
        Return String.Join("; ", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & "=" & r(1).ToString))
    End Function

    <Fact>
    Public Sub Os_cinco_procedimentos_contam_por_categoria_e_terminam_no_total()
        ' The expected counts below assume that the three occurrences made here are the only ones
        ' on this day.
        Dim dia = Ocorrencias.DiaLivre()
        Dim motivo = Ocorrencias.CriaItem("Motivo", "MotivoDS")
        Dim perfil = Ocorrencias.CriaItem("ClassifVitima", "ClassifVitimaDS")
        Dim motivoDS = Banco.Valor("SELECT MotivoDS FROM Motivo WHERE MotivoID = @id", "@id", motivo).ToString
        Dim perfilDS = Banco.Valor("SELECT ClassifVitimaDS FROM ClassifVitima WHERE ClassifVitimaID = @id", "@id", perfil).ToString
        Dim a = Ocorrencias.Cria(dia.AddHours(8), motivoID:=motivo)
        Dim b = Ocorrencias.Cria(dia.AddHours(9), motivoID:=motivo)
        ' The third occurrence is left open with the same motive; sp_motivo reports 2, so only the
        ' two closed ones count there.
        Ocorrencias.Cria(dia.AddHours(10), fechada:=False, motivoID:=motivo)
        ' The ages 35, 8 and 70 fall in three different bands. Two victims carry the new profile
        ' and one has none, which sp_perfil reports as NÃO INFORMADO.
        Ocorrencias.CriaVitima(a, "M", 35, perfil)
        Ocorrencias.CriaVitima(a, "F", 8, perfil)
        Ocorrencias.CriaVitima(b, "F", 70)
        ' USA is dispatched once to each of a and b, and USB once, so sp_recurso gives 2, 1 and a
        ' total of 3.
        Ocorrencias.CriaEnvio(a, "USA")
        Ocorrencias.CriaEnvio(b, "USA")
        Ocorrencias.CriaEnvio(b, "USB", 2)

        Assert.Equal("UNIDADE DE SUPORTE AVANÇADO=2; UNIDADE DE SUPORTE BÁSICO=1; TOTAL=3", Linhas(Executa("dbo.sp_recurso", dia)))
        Assert.Equal("1 A 11 ANOS=1; 30 A 59 ANOS=1; 60 ANOS OU MAIS=1; TOTAL=3", Linhas(Executa("dbo.sp_faixaetaria", dia)))
        Assert.Equal("FEMININO=2; MASCULINO=1; TOTAL=3", Linhas(Executa("dbo.sp_sexo", dia)))
        Assert.Equal(motivoDS & "=2; TOTAL=2", Linhas(Executa("dbo.sp_motivo", dia)))
        Assert.Equal(perfilDS & "=2; NÃO INFORMADO=1; TOTAL=3", Linhas(Executa("dbo.sp_perfil", dia)))
    End Sub

End Class
