Imports Xunit
Imports alrotix

''' <summary>
''' The look-up table classes, as their pages call them: insert, the list paged by
''' GRID-LINHAS-PAGINA, the count, one row and the update, on rows each test makes and removes.
''' </summary>
Public Class CadastrosTests
    Implements IDisposable

    ' A quoted literal and NULL: the dates every update takes, whether it binds them or pastes them.
    Private Const Ativacao As String = "'2024-01-15T08:30:00'"
    ''' <summary>
    ''' Shared, so every test instance draws its prefixes from one sequence.
    ''' </summary>
    Private Shared ReadOnly sorteio As New Random()
    ''' <summary>
    ''' Each entry holds a DELETE and the prefix it binds. Prefixo fills the list and Dispose runs
    ''' it. xUnit makes a new instance for each test and disposes it afterwards, so each test
    ''' removes only the rows its own prefixes match, even when an assertion failed.
    ''' </summary>
    Private ReadOnly limpeza As New List(Of Tuple(Of String, String))

    Public Sub New()
        ' Any culture-dependent formatting or parsing inside the called classes runs under pt-BR
        ' on this thread.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each l In limpeza
            ' The prefix is bound as @p, and the statement appends the % wildcard, so every row
            ' whose column starts with it goes.
            Banco.Executa(l.Item1, "@p", l.Item2)
        Next
    End Sub

    ''' <summary>
    ''' Eight characters, unique to the run and ending in an apostrophe, as names such as
    ''' "Olho d'Água" have: the rows a test makes start with it.
    ''' </summary>
    Private Function Prefixo(tabela As String, coluna As String) As String
        ' Next(&H100000, &HFFFFFF) always gives six hex digits, so "T", six digits and the
        ' apostrophe make eight characters. For example, 0x1A2B3C gives "T1A2B3C'". The apostrophe
        ' has to survive insert, list, count, select and update in every class.
        Dim p = "T" & sorteio.Next(&H100000, &HFFFFFF).ToString("X") & "'"
        ' Only the table and column names are pasted into the text. LIKE @p + '%' also catches the
        ' row renamed to p + " ZZ".
        limpeza.Add(Tuple.Create("DELETE FROM " & tabela & " WHERE " & coluna & " LIKE @p + '%'", p))
        Return p
    End Function

    ''' <summary>
    ''' Inserts one page and one row more through the class, in reverse order of description, then
    ''' checks the count, the first and the last page, one row and its update. Returns the key of
    ''' the first row.
    ''' </summary>
    Private Function Cadastro(tabela As String, chave As String, coluna As String,
                              insere As Func(Of String, Integer, Integer),
                              lista As Func(Of String, Integer, DataTable),
                              conta As Func(Of String, DataTable),
                              seleciona As Func(Of String, DataTable),
                              atualiza As Func(Of String, String, Integer),
                              Optional comDatas As Boolean = True) As String
        Dim p = Prefixo(tabela, coluna)
        ' The page size comes from the system parameter, and pagina + 1 rows are inserted so
        ' exactly one is left over. With 10, rows "p 10" down to "p 00" go in; rows 1 to 10 hold
        ' 00 to 09, and the leftover is 10.
        Dim pagina = CInt(cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR"))
        ' Rows are inserted in descending order, so reading them back ascending shows the list
        ' sorts by description, not by key or insertion.
        For i = pagina To 0 Step -1
            ' Each insert must report one affected row. The index i goes to the callers that
            ' derive unique codes from it.
            Assert.Equal(1, insere(p & " " & i.ToString("00"), i))
        Next
        ' The count comes back as a one-row table with a "valor" column.
        Assert.Equal(pagina + 1, CInt(conta(p).Rows(0)("valor")))
        ' The second argument is the 1-based position of the first row wanted. 1 must give rows 1
        ' to pagina, and pagina + 1 must give only the row left over.
        Dim primeira = lista(p, 1)
        Assert.Equal(pagina, primeira.Rows.Count)
        Assert.Equal(p & " 00", primeira.Rows(0)(coluna))
        ' Two-digit numbers keep text order equal to numeric order while the page size stays under
        ' 100.
        Assert.Equal(p & " " & (pagina - 1).ToString("00"), primeira.Rows(pagina - 1)(coluna))
        Dim ultima = lista(p, pagina + 1)
        Assert.Equal(1, ultima.Rows.Count)
        Assert.Equal(p & " " & pagina.ToString("00"), ultima.Rows(0)(coluna))

        ' The key of the row described "p 00" is read as text, because key types differ between
        ' tables.
        Dim id = primeira.Rows(0)(chave).ToString
        ' The new description keeps the prefix, so the cleanup still finds the row.
        Assert.Equal(1, atualiza(id, p & " ZZ"))
        Dim linha = seleciona(id).Rows(0)
        Assert.Equal(p & " ZZ", linha(coluna))
        ' Every update here passes "0" as the active flag.
        Assert.Equal(0, CInt(linha("RegAtivo")))
        If comDatas Then
            ' The update got the quoted literal and "NULL" as text. The row must hold that exact
            ' moment and a database null, whether the class binds the values or pastes them.
            Assert.Equal(New DateTime(2024, 1, 15, 8, 30, 0), linha("AtivacaoDT"))
            Assert.Equal(DBNull.Value, linha("InativacaoDT"))
        End If
        Return id
    End Function

    <Fact>
    Public Sub Apoio_bairro_base_classificacao_e_decisao_com_datas_por_parametro()
        ' Each lambda adapts one class to a common shape: insert(description, index), list(filter,
        ' start), count(filter) with 0 as the second argument, select(key) and update(key,
        ' description).
        Cadastro("TB_APOIO_SOLICITADO", "APOIOCD", "APOIODS", Function(d, i) cl_apoio.insereregistro(d, "1"),
                 AddressOf cl_apoio.busca_registro, Function(f) cl_apoio.intBuscaTotalRegistros(f, 0), AddressOf cl_apoio.selecionaRegistro,
                 Function(x, d) cl_apoio.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Cadastro("TB_BAIRRO", "Cod_Bairro", "BairroDS", Function(d, i) cl_bairro.insereregistro(d, "1", "3550308"),
                 AddressOf cl_bairro.busca_bairro, Function(f) cl_bairro.intBuscaTotalRegistros(f, 0), AddressOf cl_bairro.selecionaRegistro,
                 Function(x, d) cl_bairro.atualizaregistro(x, d, "0", Ativacao, "NULL", "3509502"))
        ' With state code 35, selecionamunicipio must list CAMPINAS from the loaded municipality
        ' table.
        Assert.Contains("CAMPINAS", Valores(cl_bairro.selecionamunicipio("35"), "Municipio"))
        Dim base = Cadastro("TB_DISTRITO", "DistritoCOD", "DistritoDS", Function(d, i) cl_base.insereregistro(d, "1", "3550308"),
                 AddressOf cl_base.busca_tipo_ligacao, Function(f) cl_base.intBuscaTotalRegistros(f, 0), AddressOf cl_base.selecionaRegistro,
                 Function(x, d) cl_base.atualizaregistro(x, d, "0", Ativacao, "NULL", "3509502"))
        ' The update moved the district to 3509502, while the insert used 3550308.
        Assert.Equal(3509502, CInt(cl_base.selecionaRegistro(base).Rows(0)("Cod_Municipio")))
        ' The row was made inactive by the update inside Cadastro, so seleciona must list inactive
        ' rows too.
        Assert.Contains(base, Valores(cl_base.seleciona(), "DistritoCOD"))
        Cadastro("ClassifVitima", "ClassifVitimaID", "ClassifVitimaDS", Function(d, i) cl_classificacao_paciente.insereregistro(d, "1"),
                 AddressOf cl_classificacao_paciente.busca_classificacao_paciente, Function(f) cl_classificacao_paciente.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_classificacao_paciente.selecionaRegistro, Function(x, d) cl_classificacao_paciente.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Cadastro("TransporteDS", "TransporteID", "TransporteDS", Function(d, i) cl_decisao_tecnica.insereregistro(d, "1"),
                 AddressOf cl_decisao_tecnica.busca_decisao_tecnica, Function(f) cl_decisao_tecnica.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_decisao_tecnica.selecionaRegistro, Function(x, d) cl_decisao_tecnica.atualizaregistro(x, d, "0", Ativacao, "NULL"))
    End Sub

    <Fact>
    Public Sub Hipotese_intercorrencia_item_cancelamento_e_documento_com_datas_no_texto()
        ' The code for each row is its description without spaces. For example, "T1A2B3C' 05"
        ' becomes "T1A2B3C'05", which is unique per row and still holds the apostrophe.
        Cadastro("CIDX", "CIDXCOD", "CIDXDS", Function(d, i) cl_hipotese_diagnostica.insereregistro(d, "1", d.Replace(" ", "")),
                 AddressOf cl_hipotese_diagnostica.busca_hd, Function(f) cl_hipotese_diagnostica.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_hipotese_diagnostica.selecionaRegistro, Function(x, d) cl_hipotese_diagnostica.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Cadastro("Intercorrencias", "IntercorrenciaID", "IntercorrenciaDS", Function(d, i) cl_intercorrencia.insereregistro(d, "1"),
                 AddressOf cl_intercorrencia.busca_intercorrencia, Function(f) cl_intercorrencia.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_intercorrencia.selecionaRegistro, Function(x, d) cl_intercorrencia.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Cadastro("TB_ITEM_VEICULO", "ITEMVEICULOCOD", "ITEMVEICULODS", Function(d, i) cl_item_veiculo.insereregistro(d, "1"),
                 AddressOf cl_item_veiculo.busca_registro, Function(f) cl_item_veiculo.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_item_veiculo.selecionaRegistro, Function(x, d) cl_item_veiculo.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Cadastro("CancelamentoTP", "CancelTP", "CancelDS", Function(d, i) cl_motivo_cancela_veiculo.insereregistro(d, "1"),
                 AddressOf cl_motivo_cancela_veiculo.busca_motivo_cancela_veiculo, Function(f) cl_motivo_cancela_veiculo.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_motivo_cancela_veiculo.selecionaRegistro, Function(x, d) cl_motivo_cancela_veiculo.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Cadastro("TBS_Orgao_Emissor_Doc_Identidade", "Cod", "Orgao_Emissor", Function(d, i) cl_tipo_documento.insereregistro(d, "1"),
                 AddressOf cl_tipo_documento.busca_tipo_documento, Function(f) cl_tipo_documento.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_tipo_documento.selecionaRegistro, Function(x, d) cl_tipo_documento.atualizaregistro(x, d, "0", Ativacao, "NULL"))
    End Sub

    <Fact>
    Public Sub Tipos_de_idade_ligacao_logradouro_ocorrencia_profissional_veiculo_e_propriedade()
        Cadastro("IdadeTP", "IdadeTP", "IdadeTPDS", Function(d, i) cl_tipo_idade.insereregistro(d, "1"),
                 AddressOf cl_tipo_idade.busca_tipo_idade, Function(f) cl_tipo_idade.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_tipo_idade.selecionaRegistro, Function(x, d) cl_tipo_idade.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Cadastro("LigacaoTP", "LigacaoTPID", "LigacaoTPDS", Function(d, i) cl_tipo_ligacao.insereregistro(d, "1"),
                 AddressOf cl_tipo_ligacao.busca_tipo_ligacao, Function(f) cl_tipo_ligacao.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_tipo_ligacao.selecionaRegistro, Function(x, d) cl_tipo_ligacao.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        ' Cod is MAX(Cod) + 1: the first row by description was the last one inserted.
        Dim maior = CInt(Banco.Valor("SELECT ISNULL(MAX(Cod), -1) FROM TBS_TP_Logradouro"))
        ' Each row gets its own abbreviation, R0 up to R followed by the page size.
        Dim logradouro = Cadastro("TBS_TP_Logradouro", "Cod", "Logradouro", Function(d, i) cl_tipo_logradouro.insereregistro(d, "1", "R" & i),
                 AddressOf cl_tipo_logradouro.busca_tipo_logradouro, Function(f) cl_tipo_logradouro.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_tipo_logradouro.selecionaRegistro, Function(x, d) cl_tipo_logradouro.atualizaregistro(x, d, "0", Ativacao, "NULL", "AV"))
        ' Starting from -1 keeps the check valid when the table begins empty.
        Assert.True(CInt(logradouro) > maior)
        Assert.Equal("AV", cl_tipo_logradouro.selecionaRegistro(logradouro).Rows(0)("Abreviatura"))
        Cadastro("Tipo", "TipoID", "TipoDS", Function(d, i) cl_tipo_ocorrencia.insereregistro(d, "1"),
                 AddressOf cl_tipo_ocorrencia.busca_tipo_ocorrencia, Function(f) cl_tipo_ocorrencia.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_tipo_ocorrencia.selecionaRegistro, Function(x, d) cl_tipo_ocorrencia.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        ' As with CIDX, the key is the description without spaces.
        Cadastro("ProfissionalTP", "ProfissionalTP", "ProfissionalDS", Function(d, i) cl_tipo_profissional.insereregistro(d, "1", d.Replace(" ", "")),
                 AddressOf cl_tipo_profissional.busca_tipo_profissional, Function(f) cl_tipo_profissional.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_tipo_profissional.selecionaRegistro, Function(x, d) cl_tipo_profissional.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        ' VeiculoTP is three characters: a letter per row and two digits for the run.
        Dim corrida = sorteio.Next(10, 100).ToString
        ' The index gives the letter: i = 0 gives "a", and higher i gives later letters, all
        ' ending in the run's two digits. The row "p 00" gets i = 0, so its key is "a" & corrida.
        ' Page sizes up to 26 stay within a to z.
        Dim tipo = Cadastro("VeiculosTP", "VeiculoTP", "VeiculoDS", Function(d, i) cl_tipo_veiculo.insereregistro(d, "1", ChrW(AscW("a"c) + i) & corrida),
                 AddressOf cl_tipo_veiculo.busca_tipo_veiculo, Function(f) cl_tipo_veiculo.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_tipo_veiculo.selecionaRegistro, Function(x, d) cl_tipo_veiculo.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Assert.Equal("a" & corrida, tipo)
        ' The update inside Cadastro left this type inactive, and seleciona still lists it.
        Assert.Contains(tipo, Valores(cl_tipo_veiculo.seleciona(), "VeiculoTP"))
        Dim propriedade = Cadastro("TB_VEICULO_PROPRIEDADE", "PROPRIEDADECOD", "PROPRIEDADEDS", Function(d, i) cl_veiculo_propriedade.insereregistro(d, "1"),
                 AddressOf cl_veiculo_propriedade.busca_registro, Function(f) cl_veiculo_propriedade.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_veiculo_propriedade.selecionaRegistro, Function(x, d) cl_veiculo_propriedade.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        ' This holds for an inactive row as well, since Cadastro set RegAtivo to 0.
        Assert.Contains(propriedade, Valores(cl_veiculo_propriedade.seleciona(), "PROPRIEDADECOD"))
    End Sub

    <Fact>
    Public Sub Unidade_de_destino_com_codigo_do_contador()
        Dim codigos As New List(Of Integer)
        Dim unidade = Cadastro("UnidadesDestino", "UnidadeCOD", "UnidadeDS",
                 Function(d, i)
                     ' Each insert first asks the class for the next unit code. The last code kept
                     ' belongs to row "p 00", the last one inserted.
                     codigos.Add(cl_unidade_destino.Seleciona_Codigo_Unidade())
                     Return cl_unidade_destino.insereregistro(codigos.Last.ToString, d, "1", "1234567")
                 End Function,
                 AddressOf cl_unidade_destino.busca_unidade_destino, Function(f) cl_unidade_destino.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_unidade_destino.selecionaRegistro, Function(x, d) cl_unidade_destino.atualizaregistro(x, d, "0", Ativacao, "NULL", "7654321"))
        Assert.Equal(codigos.Last, CInt(unidade))
        ' The counter in ParametrosGerais must stand at the last code handed out.
        Assert.Equal(codigos.Last, CInt(Banco.Valor("SELECT UNICD_ID FROM ParametrosGerais")))
        Assert.Equal("7654321", cl_unidade_destino.selecionaRegistro(unidade).Rows(0)("CNES"))
    End Sub

    <Fact>
    Public Sub Veiculo_com_placa_base_e_propriedade()
        Dim veiculo = Cadastro("Veiculos", "VeiculoID", "VeiculoDS", Function(d, i) cl_veiculo.insereregistro("USB", d, "1", "1", "ABC", "1234", "L", "1"),
                 AddressOf cl_veiculo.busca_tipo_ligacao, Function(f) cl_veiculo.intBuscaTotalRegistros(f, 0), AddressOf cl_veiculo.selecionaRegistro,
                 Function(x, d) cl_veiculo.atualizaregistro(x, "USA", d, "2", "3", "XYZ", "9876", "P", "0"), comDatas:=False)
        Dim linha = cl_veiculo.selecionaRegistro(veiculo).Rows(0)
        ' The list joins the plate letters and number with a space, so "XYZ" and "9876" become
        ' "XYZ 9876".
        Assert.Equal("XYZ 9876", cl_veiculo.busca_tipo_ligacao(linha("VeiculoDS").ToString, 1).Rows(0)("Placa"))
        ' Everything is compared as text, so column types do not matter.
        Assert.Equal({"USA", "2", "3", "XYZ", "9876", "P"}, {linha("VeiculoTP"), linha("VeiculoEmpresa"), linha("distritocod"), linha("PlacaLetra"), linha("PlacaNumero"), linha("Status")}.Select(Function(v) v.ToString))
    End Sub

    <Fact>
    Public Sub Motivo_municipio_noticia_origem_e_perfil_montados_no_texto()
        ' The prefix here only registers the cleanup of the two Tipo rows, whose descriptions
        ' start with it.
        Dim tipos = Prefixo("Tipo", "TipoDS")
        ' SCOPE_IDENTITY returns the identity made in this batch's scope, which is the id of the
        ' row just inserted.
        Dim tipo1 = Banco.Valor("INSERT INTO Tipo (TipoDS, RegAtivo) VALUES (@d, 1) SELECT SCOPE_IDENTITY()", "@d", tipos & " 1").ToString
        Dim tipo2 = Banco.Valor("INSERT INTO Tipo (TipoDS, RegAtivo) VALUES (@d, 1) SELECT SCOPE_IDENTITY()", "@d", tipos & " 2").ToString
        Dim motivo = Cadastro("Motivo", "MotivoID", "MotivoDS", Function(d, i) cl_motivo_ocorrencia.insereregistro(d, "1", tipo1),
                 AddressOf cl_motivo_ocorrencia.busca_motivo_ocorrencia, Function(f) cl_motivo_ocorrencia.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_motivo_ocorrencia.selecionaRegistro, Function(x, d) cl_motivo_ocorrencia.atualizaregistro(x, d, "0", Ativacao, "NULL", tipo2))
        ' The motive was inserted under tipo1, and the update must move it to tipo2.
        Assert.Equal(tipo2, cl_motivo_ocorrencia.selecionaRegistro(motivo).Rows(0)("TipoID").ToString)
        Assert.Contains(tipos & " 2", Valores(cl_motivo_ocorrencia.selecionatipo(), "TipoDS"))

        ' Each run picks its own block of codes that are multiples of 1000, and adds the row
        ' index. For example, base 9123000 gives 9123000 to 9123010 for a page of 10.
        Dim base = sorteio.Next(9000, 9900) * 1000
        ' The list and the count of municipalities take state 35 as an extra filter.
        Cadastro("TBS_Municipios_IBGE", "Cod_Municipio", "Municipio", Function(d, i) cl_municipio.insereregistro(d, "1", (base + i).ToString, "35"),
                 Function(f, n) cl_municipio.busca_municipio(f, n, "35"), Function(f) cl_municipio.intBuscaTotalRegistros(f, 0, "35"),
                 AddressOf cl_municipio.selecionaRegistro, Function(x, d) cl_municipio.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Assert.Equal("35", cl_municipio.busca_UF().Rows(0)("valor"))

        Dim noticia = Cadastro("NOTICIA", "NOTICIACOD", "NOTICIADS", Function(d, i) cl_noticia.insereregistro(d, "1", "TITULO", "FONTE"),
                 AddressOf cl_noticia.busca_registro, Function(f) cl_noticia.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_noticia.selecionaRegistro, Function(x, d) cl_noticia.atualizaregistro(x, d, "0", Ativacao, "NULL", "NOVO TITULO", "NOVA FONTE"))
        ' The update must also rewrite the title; the source is not read back.
        Assert.Equal("NOVO TITULO", cl_noticia.selecionaRegistro(noticia).Rows(0)("TITULODS"))
        Cadastro("OrigemOco", "OrigemOcoCOD", "OrigemOcoDS", Function(d, i) cl_origem_ligacao.insereregistro(d, "1"),
                 AddressOf cl_origem_ligacao.busca_origem_ligacao, Function(f) cl_origem_ligacao.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_origem_ligacao.selecionaRegistro, Function(x, d) cl_origem_ligacao.atualizaregistro(x, d, "0", Ativacao, "NULL"))
        Cadastro("CA_Perfil", "PERFILCOD", "PERFILNM", Function(d, i) cl_perfil.insereregistro(d, "1"),
                 AddressOf cl_perfil.busca_registro, Function(f) cl_perfil.intBuscaTotalRegistros(f, 0),
                 AddressOf cl_perfil.selecionaRegistro, Function(x, d) cl_perfil.atualizaregistro(x, d, "0", Ativacao, "NULL"))
    End Sub

    <Fact>
    Public Sub Operador_do_sistema_lista_conta_e_atualiza()
        Dim apelido = Operadores.Cria("TARM", 0)
        ' Read right after Cria, before any other operator is made, so it is this operator's id.
        Dim id = Operadores.UltimoID.ToString
        Dim inativo = Prefixo("ProfissionalTP", "ProfissionalTP")
        ' This professional type is inactive, and its code and description are both the prefix;
        ' the type list at the end must leave it out.
        Banco.Executa("INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo) VALUES (@p, @p, 'D', 0)", "@p", inativo)

        ' The nickname is searched for in upper case, both in the list and in the count.
        Dim lista = cl_operador_sistema.busca_operador(apelido.ToUpper, 1)
        Assert.Equal(id, lista.Rows(0)("OperadorID").ToString)
        Assert.Equal("TARM", lista.Rows(0)("PROFISSIONALTP"))
        Assert.Equal(1, CInt(cl_operador_sistema.intBuscaTotalRegistros(apelido.ToUpper, 0).Rows(0)("valor")))
        ' The new name and the new nickname both carry an apostrophe, and the update must still
        ' touch exactly one row.
        Assert.Equal(1, cl_operador_sistema.ro_Atualiza_Operador(id, "NOVO D'" & apelido, apelido & "'", "MEDICO", "2024-01-15T08:30:00", "1", "1", "1"))
        Dim linha = cl_operador_sistema.ro_Info_Operador(id).Rows(0)
        ' "ProfisionalTP" is spelled as the column comes back from ro_Info_Operador.
        Assert.Equal({"NOVO D'" & apelido, "MEDICO", "1"}, {linha("OperadorNM"), linha("ProfisionalTP"), linha("AcessoTP")}.Select(Function(v) v.ToString))
        ' The operator must be found again by the changed nickname, apostrophe included.
        Assert.Equal(id, cl_operador_sistema.Verifica_Existe(apelido & "'").Rows(0)("OperadorID").ToString)
        Assert.Contains("ADMINISTRADOR", Valores(cl_operador_sistema.ro_Cadastro_Lista_Perfil(), "PERFILNM"))
        Dim tipos = Valores(cl_operador_sistema.ro_Cadastro_Lista_Tipo_Profissional(), "ProfissionalTP")
        Assert.Contains("MEDICO", tipos)
        Assert.DoesNotContain("ENF", tipos)
        Assert.DoesNotContain(inativo, tipos)
    End Sub

End Class

''' <summary>Helpers the data-layer tests share.</summary>
Friend Module Tabelas

    ''' <summary>The values of one column, as text.</summary>
    Public Function Valores(dt As DataTable, coluna As String) As List(Of String)
        ' A DBNull cell becomes an empty string through ToString.
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) r(coluna).ToString).ToList
    End Function

End Module
