Imports System.Data.SqlClient
Imports Xunit
Imports alrotix

''' <summary>
''' Admission to observation: admissao on the crsamu database, the admission ids (AdmissaoID) and
''' the provisional health-card numbers (Gera_CNS), on rows each test makes.
''' </summary>
Public Class AdmissaoTests

    Private Shared ReadOnly sorteio As New Random()
    ''' <summary>
    ''' A random unit per test instance keeps the rows each test inserts apart from other tests'
    ''' rows; unidade + 1 serves as a second unit where a test needs one.
    ''' </summary>
    Private ReadOnly unidade As Integer = sorteio.Next(100000, 999999)

    Public Sub New()
        ' Every test of the class runs under the pt-BR culture on its thread, so culture-dependent
        ' conversions in the code under test behave as under that culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
    End Sub

    ''' <summary>Runs a statement on crsamu; parameters are given as name, value pairs.</summary>
    Private Shared Function Crsamu(sql As String, ParamArray valores() As Object) As Object
        ' crsamu is a separate database, reached through its own connection string rather than
        ' through the project's data-access classes.
        Using cn As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("SQLConnectionString_crsamu").ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(sql, cn)
            ' Steps by two over name, value pairs: ("@a", x, "@c", y) binds @a and @c, a trailing
            ' name without a value is skipped, and a Nothing value is sent as DBNull.
            For i = 0 To valores.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(valores(i)), If(valores(i + 1), DBNull.Value))
            Next
            ' Returns the first column of the first row, so statements without a result set give
            ' Nothing.
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function Numero(digitos As Integer) As String
        ' Digits are drawn one by one, so the string keeps its length even with leading zeros, for
        ' example "0471" for 4.
        Return String.Concat(Enumerable.Range(0, digitos).Select(Function(i) sorteio.Next(10).ToString))
    End Function

    <Fact>
    Public Sub Listas_da_unidade_so_com_linhas_ativas()
        ' Rows that must appear sit next to rows that must not: characteristic @u + 1 is inactive
        ' (0), and level @u + 1 with its 'OUTRA' link must not show among the unit's areas.
        Crsamu("INSERT INTO OBS_CARACTERISTICA_PACIENTE VALUES (@u, 'ACAMADO', 1) INSERT INTO OBS_CARACTERISTICA_PACIENTE VALUES (@u + 1, 'INATIVA', 0) " &
               "INSERT INTO OBS_CLINICAATENDIMENTO VALUES (@u, 'CLINICA MEDICA') INSERT INTO OBS_CLINICAATENDIMENTO_UNIDADE VALUES (@u, @u, 1) " &
               "INSERT INTO OBS_NIVEISOBS VALUES (@u, 'R') INSERT INTO OBS_NIVEISOBS VALUES (@u + 1, 'X') " &
               "INSERT INTO OBS_NIVEISOBS_UNIDADE VALUES (@u, @u, 'SALA VERMELHA') INSERT INTO OBS_NIVEISOBS_UNIDADE VALUES (@u + 1, @u, 'OUTRA') " &
               "INSERT INTO TBS_ORGAO_EMISSOR_DOC_IDENTIDADE VALUES (@u, 'SSP', 1)", "@u", unidade)
        Dim caracteristicas = Valores(admissao.lista_caracteristica_paciente(), "CARACTERISTICACOD")
        Assert.Contains(unidade.ToString, caracteristicas)
        Assert.DoesNotContain((unidade + 1).ToString, caracteristicas)
        Assert.Equal({"CLINICA MEDICA"}, Valores(admissao.lista_clinica_atendimento(unidade.ToString), "CLINICADS"))
        Assert.Equal({"SALA VERMELHA"}, Valores(admissao.lista_area_encaminhamento(unidade.ToString), "NIVELDS"))
        Assert.Contains(unidade.ToString, Valores(admissao.lista_tp_documento(), "COD"))
        ' UF, CAMPINAS under state 35 and the two sexes come from reference rows already in
        ' crsamu, not from this test.
        Assert.Contains("SP", Valores(admissao.lista_uf(), "UF"))
        Assert.Contains("CAMPINAS", Valores(admissao.lista_cidade(35), "MUNICIPIO"))
        Assert.Equal({"F", "M"}, Valores(admissao.lista_sexo(), "SEXOCOD").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub Bairro_novo_no_municipio_pesquisado()
        Assert.Equal("3509502", admissao.pesquisa_municipio("CAMPINAS", "35").Rows(0)("cod_municipio"))
        ' A random name, so the neighbourhood cannot exist before insere_bairro; the new code must
        ' then be found by that name.
        Dim nome = "BAIRRO " & Numero(8)
        Assert.Equal(0, admissao.pesquisa_bairro(nome, "35", "3509502").Rows.Count)
        Dim bairro = admissao.insere_bairro(nome, "35", "3509502", "7")
        Assert.True(bairro > 0)
        Assert.Equal(bairro, CInt(admissao.pesquisa_bairro(nome, "35", "3509502").Rows(0)("cod_bairro")))
    End Sub

    <Fact>
    Public Sub Paciente_inserido_e_completado_pelo_CNS()
        ' A 15-character CNS starting with 7, random enough to match no other patient.
        Dim cns = "7" & Numero(14)
        admissao.insere_info_paciente("JOSE DA SILVA", Nothing, Nothing, 35, "3550308", Nothing, Nothing, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, cns, Nothing, Nothing, Nothing, Nothing, Nothing)
        Assert.Equal(1, admissao.pesquisa_valida_pesquisa_paciente(cns, "JOSE DA SILVA").Rows.Count)
        ' The update renames the patient, so the old name no longer matches the CNS; the date
        ' string, the neighbourhood code 12 and its name must reach OBS_PACIENTES.
        admissao.atualiza_info_paciente("JOSE DA SILVA SANTOS", "MARIA", "1980-05-17T00:00:00", 35, "3509502", "RUA A", "10", 12, "CENTRO", "13000000", "19", "33334444", "M", "1", "123456", cns, "", "", "", "", "jose@exemplo.com")
        Assert.Equal(0, admissao.pesquisa_valida_pesquisa_paciente(cns, "JOSE DA SILVA").Rows.Count)
        Assert.Equal(1, admissao.pesquisa_valida_pesquisa_paciente(cns, "JOSE DA SILVA SANTOS").Rows.Count)
        Assert.Equal(New DateTime(1980, 5, 17), Crsamu("SELECT DTNASCTO FROM OBS_PACIENTES WHERE PACIENTECNS = @c", "@c", cns))
        Assert.Equal("3509502 12 CENTRO", Crsamu("SELECT MUNICIPIOID + ' ' + CONVERT(varchar(10), COD_BAIRRO) + ' ' + BAIRRO FROM OBS_PACIENTES WHERE PACIENTECNS = @c", "@c", cns))
    End Sub

    <Fact>
    Public Sub Atendimento_aberto_encaminhado_a_outra_area_com_acompanhante()
        Dim admissaoID = Numero(10)
        Dim cns = "7" & Numero(14)
        Dim oco = Banco.NovaOcorrenciaID().ToString
        admissao.gera_cadastro_atendimento(admissaoID, cns, "ANA", "1", "F", "2", "2024-01-15T08:00:00", "2024-01-15T08:10:00", unidade.ToString, "3", "123456789012345", "225125")
        ' Single also checks that the new admission made exactly one attendance row.
        Dim idseq = admissao.busca_idseq(admissaoID).Rows.Cast(Of DataRow).Single()("IDSEQ").ToString
        Assert.Equal(1, admissao.atualiza_idseq_principal(idseq))
        Assert.Equal("ANA", Crsamu("SELECT PACIENTENOME FROM OBS_PRE_CADASTRO WHERE ADMISSAOID = @a", "@a", admissaoID))
        ' The registration that links the admission to the CNS is made outside this code.
        Crsamu("INSERT INTO OBS_CADPACIENTES (ADMISSAOID, PACIENTECNS) VALUES (@a, @c)", "@a", admissaoID, "@c", cns)
        Assert.Equal(1, admissao.verifica_paciente_atendimento(cns).Rows.Count)

        ' Forwarding to area 4 adds a second row with the first as its principal, closes the first
        ' with exit type INTERNO, and links the admission to the occurrence in INT_CRSAMU; the CNS
        ' still counts one attendance.
        admissao.encaminha_area_destino(oco, idseq, "123456789012345", "225125", "2024-01-15T09:00:00", admissaoID, "4", "2024-01-15T08:00:00", "2024-01-15T08:10:00", unidade.ToString, "3")
        Assert.Equal(2, admissao.busca_idseq(admissaoID).Rows.Count)
        Assert.Equal(1, admissao.verifica_paciente_atendimento(cns).Rows.Count)
        Assert.Equal(4, CInt(Crsamu("SELECT OBSTP FROM OBS_ATENDIMENTO WHERE IDSEQPRINCIPAL = @i AND IDSEQ <> @i", "@i", idseq)))
        Assert.Equal("INTERNO", Crsamu("SELECT SAIDATP FROM OBS_ATENDIMENTOSAIDA WHERE IDSEQ = @i", "@i", idseq))
        Assert.Equal(CLng(oco), CLng(Crsamu("SELECT OCORRENCIA_CRSAMU_ID FROM INT_CRSAMU WHERE ADMISSAOID = @a", "@a", admissaoID)))

        admissao.insere_acompanhante(admissaoID, "PEDRO", "1", "999", "11", "99998888")
        ' The DDD "11" is expected back as " 11", with a leading space.
        Assert.Equal(" 11", Crsamu("SELECT TELEFONEDDD FROM OBS_ACOMPANHANTE WHERE ADMISSAOID = @a", "@a", admissaoID))
    End Sub

    <Fact>
    Public Sub AdmissaoDV_e_GeraAdmissaoID()
        ' Weights 10 down to 2. 1*10 + 2*9 + 3*8 + 4*7 + 5*2 = 90, 90 mod 11 = 2, 11 - 2 = 9.
        Assert.Equal("9", AdmissaoID.AdmissaoDV("123400005", unidade))
        ' 2*10 + 4*9 + 4*8 + 9*6 + 7*2 = 156, mod 11 = 2: 9.
        Assert.Equal("9", AdmissaoID.AdmissaoDV("244090007", unidade))
        ' 1*5 + 3*2 = 11, mod 11 = 0: 11 is written 0.
        Assert.Equal("0", AdmissaoID.AdmissaoDV("000001003", unidade))
        ' 2*10 + 4*9 + 4*8 + 9*6 + 1*2 = 144, mod 11 = 1: 10 has no digit.
        Assert.Equal("X", AdmissaoID.AdmissaoDV("244090001", unidade))
        ' Fewer than nine characters, or a non-digit, gives the string "False" rather than an
        ' exception.
        Assert.Equal("False", AdmissaoID.AdmissaoDV("24409000", unidade))
        Assert.Equal("False", AdmissaoID.AdmissaoDV("24409000A", unidade))

        ' The two-digit year plus the day of the year + 399, always three digits (400 to 765): day
        ' 15 gives 414, day 366 gives 765.
        Dim dia = Date.Now.ToString("yy") & (Date.Now.DayOfYear + 399).ToString
        ' A unit with no sequence row gets an error, not an empty id.
        Assert.ThrowsAny(Of Exception)(Function() AdmissaoID.GeraAdmissaoID(unidade))
        ' Sequence 7 for the unit; after the id is issued, the stored value is one past the number
        ' used.
        Banco.Executa("INSERT INTO OBS_PARAMETROS (UNICODUNID, ADMISSAOSEQ) VALUES (@u, 7)", "@u", unidade)
        Dim id = AdmissaoID.GeraAdmissaoID(unidade)
        Assert.Equal(dia & "0007" & AdmissaoID.AdmissaoDV(dia & "0007", unidade), id)
        Assert.Equal(8, CInt(Banco.Valor("SELECT ADMISSAOSEQ FROM OBS_PARAMETROS WHERE UNICODUNID = @u", "@u", unidade)))
        ' A sequence whose digit would be X is passed over.
        Dim x = Enumerable.Range(8, 200).First(Function(s) AdmissaoID.AdmissaoDV(dia & s.ToString("0000"), unidade) = "X")
        ' Sets the sequence to the first value from 8 whose digit would be X; the generator must
        ' move on to x + 1 and store x + 2.
        Banco.Executa("UPDATE OBS_PARAMETROS SET ADMISSAOSEQ = @s WHERE UNICODUNID = @u", "@s", x, "@u", unidade)
        Assert.StartsWith(dia & (x + 1).ToString("0000"), AdmissaoID.GeraAdmissaoID(unidade))
        Assert.Equal(x + 2, CInt(Banco.Valor("SELECT ADMISSAOSEQ FROM OBS_PARAMETROS WHERE UNICODUNID = @u", "@u", unidade)))
    End Sub

    <Fact>
    Public Sub CalcDigito_do_CNS_provisorio()
        ' Weights 15 down to 2: 9*15 + 1*14 + 2*13 + 3*12 + 4*11 + 5*10 + 6*9 + 1*3 + 2*2 = 366,
        ' 366 mod 11 = 3, 11 - 3 = 8.
        Assert.Equal("8", Gera_CNS.CalcDigito("91234560000012", unidade, 0))
        ' 1*15 = 15, mod 11 = 4: 7.
        Assert.Equal("7", Gera_CNS.CalcDigito("10000000000000", unidade, 0))
        ' 1*5 + 3*2 = 11, mod 11 = 0: 0.
        Assert.Equal("0", Gera_CNS.CalcDigito("00000000001003", unidade, 0))
        ' 6*2 = 12, mod 11 = 1: X.
        Assert.Equal("X", Gera_CNS.CalcDigito("00000000000006", unidade, 0))
        Assert.Equal("False", Gera_CNS.CalcDigito("9123456000001", unidade, 0))
        Assert.Equal("False", Gera_CNS.CalcDigito("9123456000001A", unidade, 0))
    End Sub

    <Fact>
    Public Sub CalcNumero_avanca_so_a_sequencia_da_unidade_e_ConvertCNS_passa_a_tipo_8()
        ' A unit with no OBS_TAS row gets an exception.
        Assert.ThrowsAny(Of Exception)(Function() Gera_CNS.CalcNumero(unidade, 0))
        ' A second unit's row lets the checks below confirm that only the requested unit's
        ' sequence moves.
        Banco.Executa("INSERT INTO OBS_TAS (UNICODUNID, CNSSEQ, NTAS) VALUES (@u, '0000012', '123456') INSERT INTO OBS_TAS (UNICODUNID, CNSSEQ, NTAS) VALUES (@u + 1, '0000500', '654321')", "@u", unidade)
        ' 9*15 + 1*14 + 2*13 + 3*12 + 4*11 + 5*10 + 6*9 + 1*3 + 2*2 = 366: digit 8, as above.
        Assert.Equal("912345600000128", Gera_CNS.CalcNumero(unidade, 0))
        ' The stored sequence 0000012 is used and then advanced: the number is 9, NTAS 123456,
        ' sequence 0000012 and digit 8.
        Assert.Equal("0000013", Banco.Valor("SELECT CNSSEQ FROM OBS_TAS WHERE UNICODUNID = @u", "@u", unidade))
        Assert.Equal("0000500", Banco.Valor("SELECT CNSSEQ FROM OBS_TAS WHERE UNICODUNID = @u", "@u", unidade + 1))
        ' 8*15 + 1*14 + 2*13 + 3*12 + 4*11 + 5*10 + 6*9 + 1*3 + 3*2 = 353, mod 11 = 1: X. The next
        ' number, ...14: 8*15 + ... + 1*3 + 4*2 = 355, mod 11 = 3: 8.
        Assert.Equal("X", Gera_CNS.CalcNumero(unidade, 1))
        ' The call that returned "X" still used 0000013, so this call takes 0000014.
        Assert.Equal("812345600000148", Gera_CNS.CalcNumero(unidade, 1))
        ' The type-9 number becomes type 8: 8*15 + ... + 1*3 + 2*2 = 351, mod 11 = 10: 1.
        Assert.Equal("812345600000121", Gera_CNS.ConvertCNS("912345600000128", unidade))
    End Sub

End Class
