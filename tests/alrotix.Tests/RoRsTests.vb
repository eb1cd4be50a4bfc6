Imports Xunit
Imports alrotix

''' <summary>
''' ro (crews, professionals, vehicles, items, bases) and rs (medical regulation), cl_cadastro.vb,
''' on rows each test makes.
''' </summary>
Public Class RoRsTests
    Implements IDisposable

    ''' <summary>
    ''' One generator shared by every instance, so tests that start close together still draw
    ''' different prefixes.
    ''' </summary>
    Private Shared ReadOnly sorteio As New Random()
    ''' <summary>
    ''' Prefix stamped on every name this class inserts, "T" plus seven hex digits (for example
    ''' T1A2B3C4); xUnit builds a new instance per test, so each test gets its own prefix and
    ''' Dispose can delete its rows by LIKE.
    ''' </summary>
    Private ReadOnly p As String = "T" & sorteio.Next(&H1000000, &HFFFFFFF).ToString("X")

    Public Sub New()
        ' Sets pt-BR on the test thread so any culture-dependent parsing or formatting in the code
        ' under test behaves the same in every test.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each entry is "table|column"; the Replace turns "Equipes|EquipeDS" into "Equipes WHERE
        ' EquipeDS", giving DELETE FROM Equipes WHERE EquipeDS LIKE @p + '%'.
        For Each tabela In {"Profissionais|ProfissionalNM", "ProfissionalTP|ProfissionalTP", "Equipes|EquipeDS", "Veiculos|VeiculoDS", "TB_ITEM_VEICULO|ITEMVEICULODS", "TB_DISTRITO|DistritoDS"}
            Banco.Executa("DELETE FROM " & tabela.Replace("|", " WHERE ") & " LIKE @p + '%'", "@p", p)
        Next
    End Sub

    ''' <summary>
    ''' Reads the key of a row the test just inserted, looked up by its prefixed name and returned
    ''' as text for comparison with list values.
    ''' </summary>
    Private Function Id(sql As String, valor As String) As String
        Return Banco.Valor(sql, "@v", valor).ToString
    End Function

    <Fact>
    Public Sub Profissionais_paginados_atualizados_e_inativados()
        ' The two insert routines are pinned to different return values, 1 and -1, so callers
        ' checking either one must keep them.
        Assert.Equal(1, ro.ro_Insere_Profissional("", "ENF", p & " ANA", "111", "ANA", "11", "5550001", "D", "1"))
        Assert.Equal(-1, ro.InsereregistroProfissional("TECENF", p & " BIA", "222", "BIA", "D", "1", "5550002", "11"))
        Assert.Equal(2, CInt(ro.IntBuscaTotalRegistrosProfissionais(p, 0).Rows(0)("valor")))
        ' With exactly two prefixed rows, the argument 2 must yield only BIA.
        Dim bia = ro.SelecionaProfissionais(p, 2)
        Assert.Equal(p & " BIA", bia.Rows.Cast(Of DataRow).Single()("ProfissionalNM"))
        ' Status "D" is reported as "DISPONÍVEL"; the accent is part of the expected text.
        Assert.Equal("DISPONÍVEL", bia.Rows(0)("SITUACAO"))
        Dim ana = Id("SELECT ProfissionalID FROM Profissionais WHERE ProfissionalNM = @v", p & " ANA")
        Dim biaID = bia.Rows(0)("ProfissionalID").ToString
        Assert.Contains(p & " ANA", Valores(ro.ro_Cadastro_Lista_Profissional(), "ProfissionalNM"))

        ' One update changes type, status, phone and DDD at once; the next line reads all four
        ' back.
        Assert.Equal(-1, ro.AtualizaregistroProfissional(biaID, "ENF", p & " BIA", "222", "BIA", "I", "1", "5550009", "19"))
        Dim linha = ro.SelecionaRegistroProfissional(biaID).Rows(0)
        Assert.Equal({"ENF", "I", "19", "5550009"}, {linha("ProfissionalTP"), linha("Status"), linha("ProfissionalTelefoneDDD"), linha("ProfissionalTelefoneNM")}.Select(Function(v) v.ToString))
        Assert.Equal(-1, ro.ro_Atualiza_Profissional(ana, "ENF", p & " ANA", "111", "ANINHA", "11", "", "D", "1"))
        linha = ro.ro_Info_Profissional(ana).Rows(0)
        Assert.Equal("ANINHA", linha("ProfissionalAP"))
        Assert.Equal(DBNull.Value, linha("ProfissionalTelefoneNM"))
        ' Removal is logical: the row is still returned afterwards, only with RegAtivo 0.
        Assert.Equal(1, ro.ApagaRegistroProfissional(ana))
        Assert.Equal(0, CInt(ro.ro_Info_Profissional(ana).Rows(0)("RegAtivo")))
    End Sub

    <Fact>
    Public Sub Equipe_montada_com_disponiveis_e_desmontada()
        ' An inactive type shown to both lists must not be offered.
        Banco.Executa("INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo) VALUES (@p, @p, 'D', 0)", "@p", p)
        ' TARM must be absent although it is a type used elsewhere, so the list is not simply
        ' every active type.
        Dim tipos = Valores(ro.ro_Cadastro_Lista_ProfissionalTP(), "ProfissionalTP")
        Assert.Contains("ENF", tipos)
        Assert.Contains("MEDICO", tipos)
        Assert.DoesNotContain("TARM", tipos)
        Assert.DoesNotContain(p, tipos)

        ' Active flag "1" makes the team appear in the active-only list.
        Assert.Equal(1, ro.ro_Insere_Equipe(p & " EQUIPE", "1"))
        Dim equipe = Id("SELECT EquipeID FROM Equipes WHERE EquipeDS = @v", p & " EQUIPE")
        Assert.Contains(equipe, Valores(ro.ro_Cadastro_Lista_Equipe_Ativo(), "EquipeID"))
        ro.ro_Insere_Profissional("", "CONDUTOR", p & " CAIO", "333", "CAIO", "11", "5550003", "D", "1")
        Dim caio = Id("SELECT ProfissionalID FROM Profissionais WHERE ProfissionalNM = @v", p & " CAIO")
        Assert.Contains(caio, Valores(ro.ro_Lista_ProfissionaisDisponiveis("CONDUTOR"), "PROF_ID"))

        ' Allocating shows the professional with the type description in parentheses and takes him
        ' out of the available list.
        Assert.Equal(1, ro.ro_Configura_Equipe(equipe, caio))
        Assert.Equal(p & " CAIO(CONDUTOR SOCORRISTA)", ro.ro_Lista_Profissionais_Alocados_Equipe(equipe).Rows(0)("ProfissionalNM"))
        Assert.DoesNotContain(caio, Valores(ro.ro_Lista_ProfissionaisDisponiveis("CONDUTOR"), "PROF_ID"))
        ' Dismantling releases every allocation of the team, leaving no rows.
        Assert.Equal(1, ro.ro_Desmonta_Equipe(equipe))
        Assert.Equal(0, ro.ro_Lista_Profissionais_Alocados_Equipe(equipe).Rows.Count)

        ' Flag "0" inactivates: the team stays in the full list but leaves the active list.
        Assert.Equal(1, ro.ro_Atualiza_Equipe(equipe, p & " EQUIPE B", "0"))
        Assert.Equal(p & " EQUIPE B", ro.ro_Info_Equipe(equipe).Rows(0)("EquipeDS"))
        Assert.Contains(equipe, Valores(ro.ro_Cadastro_Lista_Equipe(), "EquipeID"))
        Assert.DoesNotContain(equipe, Valores(ro.ro_Cadastro_Lista_Equipe_Ativo(), "EquipeID"))
    End Sub

    <Fact>
    Public Sub Veiculo_cadastrado_muda_de_situacao_com_historico_e_itens_retidos()
        Dim tipos = Valores(ro.ro_Cadastro_Lista_VeiculoTP(), "VeiculoTP")
        Assert.Contains("USB", tipos)
        Assert.DoesNotContain("VIR", tipos)
        Assert.Equal(1, ro.ro_Insere_Veiculo("USB", p & " USB", "1", "1", "ABC", "1234", "L", "1"))
        Dim veiculo = Id("SELECT VeiculoID FROM Veiculos WHERE VeiculoDS = @v", p & " USB")
        Assert.Contains(veiculo, Valores(ro.ro_Cadastro_Lista_Veiculo(), "VeiculoID"))
        ' The type code "USB" must be stored as ID_VeiculoTP 6.
        Assert.Equal(6, CInt(Banco.Valor("SELECT ID_VeiculoTP FROM Veiculos WHERE VeiculoID = @v", "@v", veiculo)))
        ' Status "L" is shown as "LIVRE".
        Assert.Equal("LIVRE", ro.ro_Info_Veiculo(veiculo).Rows(0)("SituacaoDS"))

        Assert.Equal(1, ro.ro_Atualiza_Veiculo(veiculo, "USB", p & " USB", "1", "1", "ABC", "1234", "O", "1"))
        Assert.Equal("O", ro.ro_SelecionaStatusVeic(veiculo).Rows(0)("Status"))
        ' From O the table allows L and P; with no previous status L is held back.
        Assert.Equal({"P"}, Valores(ro.ro_Lista_SituacaoVeiculo(veiculo), "SituacaoCOD"))
        Assert.Equal(2, ro.ro_Atualiza_Situacao_Veiculo(veiculo, "P", "O", "1"))
        Assert.Equal("P", ro.ro_SelecionaStatusVeic(veiculo).Rows(0)("Status"))
        Assert.Equal("O P", Banco.Valor("SELECT StatusDO + ' ' + StatusD1 FROM Historico_Situacao_Veiculo WHERE veiculoID = @v", "@v", veiculo))

        Assert.Equal(1, ro.ro_Insere_Item(p & " MACA", "1"))
        Dim item = Id("SELECT ITEMVEICULOCOD FROM TB_ITEM_VEICULO WHERE ITEMVEICULODS = @v", p & " MACA")
        ' Inactivating an item with "0" keeps it in both item lists checked below.
        Assert.Equal(1, ro.ro_Atualiza_Item(item, p & " MACA RETRATIL", "0"))
        Assert.Equal(p & " MACA RETRATIL", ro.ro_Info_Item(item).Rows(0)("ITEMVEICULODS"))
        Assert.Contains(item, Valores(ro.ro_Cadastro_Lista_Item(), "ITEMVEICULOCOD"))
        Assert.Contains(item, Valores(ro.ro_Cadastro_Itens(), "ItemVeiculoCOD"))
        ' Two retentions of the same item; the second already has DEVOLVIDO set, so only the
        ' HOSPITAL one must come back.
        Banco.Executa("INSERT INTO VEICULO_ITEMRETIDO (VEICULOID, ITEMRETIDOCOD, UNIDADE) VALUES (@v, @i, 'HOSPITAL')", "@v", veiculo, "@i", item)
        Banco.Executa("INSERT INTO VEICULO_ITEMRETIDO (VEICULOID, ITEMRETIDOCOD, UNIDADE, DEVOLVIDO) VALUES (@v, @i, 'UPA', GETDATE())", "@v", veiculo, "@i", item)
        Assert.Equal("HOSPITAL", ro.ro_busca_itens(veiculo).Rows.Cast(Of DataRow).Single()("UNIDADE"))
    End Sub

    <Fact>
    Public Sub Base_cadastrada_com_municipio()
        Assert.Equal(1, ro.ro_Insere_Base(p & " BASE", "3550308", "1"))
        Dim base = Id("SELECT DistritoCOD FROM TB_DISTRITO WHERE DistritoDS = @v", p & " BASE")
        Assert.Contains(base, Valores(ro.ro_Lista_Base(), "DistritoCOD"))
        Assert.Contains(base, Valores(ro.ro_Cadastro_Lista_Base(), "DistritoCOD"))
        ' The municipality code is resolved to a name: 3509502 must read back as "CAMPINAS", and
        ' RegAtivo as "0".
        Assert.Equal(1, ro.ro_Atualiza_Base(base, p & " BASE NORTE", "3509502", "0"))
        Dim linha = ro.ro_Info_Base(base).Rows(0)
        Assert.Equal({p & " BASE NORTE", "CAMPINAS", "0"}, {linha("DistritoDS"), linha("Municipio"), linha("RegAtivo")}.Select(Function(v) v.ToString))
    End Sub

    <Fact>
    Public Sub Regulacao_pelo_tipo_do_operador_de_destino_ou_de_origem()
        Dim oco = Banco.NovaOcorrenciaID()
        ' UltimoID is read right after each Cria, so each call's ID is captured before the next
        ' creation.
        Operadores.Cria("MEDICO", 0)
        Dim medico = Operadores.UltimoID
        Operadores.Cria("TARM", 0)
        Dim tarm = Operadores.UltimoID
        ' Only the position of the lowest victim counts.
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, VitimaID, OperadorOrigem, OperadorDestino) VALUES (@o, 1, @m, @t)", "@o", oco, "@m", medico, "@t", tarm)
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, VitimaID, OperadorOrigem, OperadorDestino) VALUES (@o, 2, @t, @m)", "@o", oco, "@m", medico, "@t", tarm)
        ' Victim 1 goes from MEDICO to TARM, so matching by destination type gives TARM one row
        ' and MEDICO none; victim 2, reversed, would give the opposite.
        Assert.Equal(1, rs.rs_regulacao_profissional(oco.ToString, "TARM").Rows.Count)
        Assert.Equal(0, rs.rs_regulacao_profissional(oco.ToString, "MEDICO").Rows.Count)
        ' This variant matches by origin type: MEDICO, the origin of victim 1, gets one row and
        ' TARM none.
        Assert.Equal(1, rs.rs_regulacao_profissional_med(oco.ToString, "MEDICO").Rows.Count)
        Assert.Equal(0, rs.rs_regulacao_profissional_med(oco.ToString, "TARM").Rows.Count)
    End Sub

End Class
