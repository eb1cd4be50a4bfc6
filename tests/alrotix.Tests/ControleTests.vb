Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit
Imports alrotix

''' <summary>
''' The dispatch, operator and utility classes: saidas, veiculo_controle, smi, usuario_*,
''' integracao_siclos, pesquisa (controle.vb), cl_geral, Erro and adm.Master's operator helpers,
''' on rows each test makes.
''' </summary>
Public Class ControleTests
    Implements IDisposable

    ''' <summary>
    ''' The generator is Shared, so every test instance draws from it. The prefix p and the random
    ''' codes built from it keep the rows of parallel runs apart.
    ''' </summary>
    Private Shared ReadOnly sorteio As New Random()
    ''' <summary>
    ''' Next(&amp;H1000000, &amp;HFFFFFFF) returns a value from 16777216 up to 268435454, and every
    ''' such value formats as exactly seven hex digits. For example, 16777216 gives "1000000", so p
    ''' is always "T" plus seven characters.
    ''' </summary>
    Private ReadOnly p As String = "T" & sorteio.Next(&H1000000, &HFFFFFFF).ToString("X")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own occurrence id. The
    ''' Ocorrencia and Vinculo helpers and the inline inserts use that id as OcorrenciaID.
    ''' </summary>
    Private ReadOnly oco As Long = Banco.NovaOcorrenciaID()
    ''' <summary>
    ''' The nickname starts with p, so a search by the prefix also reaches the occurrence. The
    ''' monitor query returns it uppercased.
    ''' </summary>
    Private ReadOnly apelido As String = p & " COLISAO"

    Public Sub New()
        ' The culture is set on the test thread before any call. The ToString and CInt/CLng
        ' conversions in the assertions, and those the called code makes on this thread, then
        ' follow pt-BR formats.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("pt-BR")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Vehicles, professionals and street types are found by the p prefix in their description
        ' or name and removed in one batch. The other rows the tests insert are not matched here.
        Banco.Executa("DELETE FROM Veiculos WHERE VeiculoDS LIKE @p + '%' DELETE FROM Profissionais WHERE ProfissionalNM LIKE @p + '%' DELETE FROM TBS_TP_Logradouro WHERE Logradouro LIKE @p + '%'", "@p", p)
    End Sub

    ''' <summary>An open occurrence in São Paulo, risk 1 (VERM, #FF0000), with its caller.</summary>
    Private Sub Ocorrencia(dtHr As DateTime, Optional logradouroTP As Integer = 0)
        ' The caller's phone is the last eight digits of oco, which the phone search in
        ' Pesquisa_de_ocorrencias relies on. Cod_Bairro is 0 while Bairro is 'CENTRO', and the
        ' monitor test expects "(bairro não informado)" in the address.
        Banco.Executa("INSERT INTO Ocorrencia (OcorrenciaID, DtHr, RISCOCOD, LogradouroTP, Logradouro, Numero, Cod_Bairro, Bairro, MunicipioID, EstadoID, OcorrenciaApelido, TelefoneDDD, TelefoneNM) " &
                      "VALUES (@o, @d, 1, @tp, 'DAS FLORES', '10', 0, 'CENTRO', 3550308, '35', @a, '11', @tel)",
                      "@o", oco, "@d", dtHr, "@tp", logradouroTP, "@a", apelido, "@tel", Right(oco.ToString, 8))
        ' The caller row supplies SolicitanteNM, which the monitor returns as "JOAO" and which
        ' filter 4 searches.
        Banco.Executa("INSERT INTO Solicitante (OcorrenciaID, SolicitanteNM) VALUES (@o, 'joao')", "@o", oco)
    End Sub

    Private Function Veiculo(status As String, Optional ativo As Integer = 1) As Integer
        ' The description is p, a space, the status and the active flag, for example "T1A2B3C4
        ' P0". Dispose can therefore remove it. SCOPE_IDENTITY returns the new VeiculoID as a
        ' decimal, so CInt is needed.
        Return CInt(Banco.Valor("INSERT INTO Veiculos (VeiculoTP, VeiculoDS, Status, RegAtivo) VALUES ('USB', @d, @s, @a) SELECT SCOPE_IDENTITY()",
                                "@d", p & " " & status & ativo, "@s", status, "@a", ativo))
    End Function

    ''' <summary>A crew link of the vehicle to the occurrence: Status NULL is open, 'F' closed.</summary>
    Private Sub Vinculo(veiculoID As Integer, status As String, minutos As Integer)
        ' RegistroDT is set that many minutes in the past, so two links of one vehicle get
        ' distinct times. VeiculoSEQ is always 1, matching the single request the tests make.
        Banco.Executa("INSERT INTO FORMEQUIPE_OcorrenciaVeiculoProfissional (OcorrenciaID, VeiculoID, VeiculoSEQ, Status, RegistroDT) VALUES (@o, @v, 1, @s, @d)",
                      "@o", oco, "@v", veiculoID, "@s", status, "@d", Now.AddMinutes(-minutos))
    End Sub

    <Fact>
    Public Sub Saidas_monitor_da_ocorrencia_aberta()
        ' Cria returns the nickname and UltimoID is read right after it, so the id belongs to that
        ' operator only if nothing is created in between. The nickname is uppercased because the
        ' name queries compare "TESTE " plus its upper form.
        Dim tarm = Operadores.Cria("TARM", 0).ToUpper, tarmID = Operadores.UltimoID
        Dim medico = Operadores.Cria("MEDICO", 0).ToUpper, medicoID = Operadores.UltimoID
        ' A random code from 900000 to 999998 for a street type named with the prefix. The address
        ' then begins with p and Dispose removes the type.
        Dim tp = sorteio.Next(900000, 999999)
        Banco.Executa("INSERT INTO TBS_TP_Logradouro (Cod, Logradouro, RegAtivo) VALUES (@c, @p + ' RUA', 1)", "@c", tp, "@p", p)
        ' Opened 95 minutes ago, so the open time is expected as "95 min.", or "96 min." if a
        ' minute boundary passes during the test.
        Ocorrencia(Now.AddMinutes(-95), tp)
        Banco.Executa("INSERT INTO Vitimas (OcorrenciaID, VitimaNM) VALUES (@o, 'MARIA')", "@o", oco)
        ' The doctor read it and sent it on to the TARM, who has not yet.
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, VitimaID, OrigemDTHR, DestinoDTHR, LeituraDTHR, OperadorOrigem, OperadorDestino, RegistroDT) VALUES (@o, 1, @d, @d, @d, @t, @m, @d)",
                      "@o", oco, "@d", Now.AddMinutes(-90), "@t", tarmID, "@m", medicoID)
        ' This second row goes from the doctor to the TARM and has no destination or read time.
        ' The test expects filter 6 to match the TARM's id and not the doctor's.
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, VitimaID, OrigemDTHR, OperadorOrigem, OperadorDestino, RegistroDT) VALUES (@o, 1, @d, @m, @t, @d)",
                      "@o", oco, "@d", Now.AddMinutes(-80), "@t", tarmID, "@m", medicoID)
        Dim veiculoID = Veiculo("O")
        ' One USB request (StatusEnvio 1) and one dispatch of the vehicle give the expected counts
        ' of one vehicle requested and one sent.
        Banco.Executa("INSERT INTO FORMEQUIPE_SolicitacaoVeiculo (OcorrenciaID, VeiculoTP, VeiculoSEQ, RegistroDT, StatusEnvio) VALUES (@o, 'USB', 1, GETDATE(), 1)", "@o", oco)
        Banco.Executa("INSERT INTO OcorrenciaMovimentacao (OcorrenciaID, VeiculoSEQ, VeiculoID, EnvioEquipeDT) VALUES (@o, 1, @v, GETDATE())", "@o", oco, "@v", veiculoID)
        Dim profissional = Banco.Valor("INSERT INTO Profissionais (ProfissionalNM, ProfissionalTP, ProfissionalTelefoneDDD, ProfissionalTelefoneNM) VALUES (@n, 'CONDUTOR', '11', '5550001') SELECT SCOPE_IDENTITY()", "@n", p & " CAIO")
        Banco.Executa("INSERT INTO FORMEQUIPE_OcorrenciaVeiculoProfissional (OcorrenciaID, VeiculoID, VeiculoSEQ, ProfissionalID, RegistroDT) VALUES (@o, @v, 1, @p, GETDATE())", "@o", oco, "@v", veiculoID, "@p", profissional)

        ' Filter "1" searches by the last four digits of the occurrence number. Other occurrences
        ' can share those digits, so Single picks the row by the full id.
        Dim linha = saidas.saidas_Posicao_Ocorrencia(Right(oco.ToString, 4), "1").Rows.Cast(Of DataRow).Single(Function(r) CLng(r("ocorrenciaid")) = oco)
        Assert.Equal({apelido.ToUpper, "JOAO", "1", "1", "1"}, {linha("ocorrenciaApelido"), linha("SolicitanteNM"), linha("NumeroVitimas"), linha("NumeroVeiculosEnviados"), linha("NumeroVeiculosSolicitados")}.Select(Function(v) v.ToString))
        Assert.Matches("^9[56] min\.$", linha("TempoOcorrenciaAberta").ToString)
        Assert.Equal(p & " RUA DAS FLORES 10 - (bairro não informado) / SÃO PAULO", linha("EnderecoOco"))
        ' Each entry is "filter|value" split on '|'. Filter 2 takes the street name, 3 the prefix
        ' that begins both the nickname and the street type, 4 the caller and 6 the TARM id.
        For Each filtro In {"2|FLORES", "3|" & p, "4|JOAO", "6|" & tarmID}
            Assert.Contains(oco.ToString, Valores(saidas.saidas_Posicao_Ocorrencia(filtro.Split("|"c)(1), filtro.Split("|"c)(0)), "ocorrenciaid"))
        Next
        Assert.DoesNotContain(oco.ToString, Valores(saidas.saidas_Posicao_Ocorrencia(medicoID.ToString, "6"), "ocorrenciaid"))

        Dim icones = saidas.saidas_Posicao_Icones(oco.ToString)
        ' Two icons are expected in this order, telephone then bag. Their STATUS values are off
        ' and on, given the unread position and the dispatched vehicle.
        Assert.Equal({"icone-telefone-ativo", "icone-mala-ativo"}, Valores(icones, "IMAGE"))
        Assert.Equal({"off", "on"}, Valores(icones, "STATUS"))
        Assert.Equal("UNIDADE DE SUPORTE BÁSICO", saidas.saidas_Posicao_Veiculo(oco.ToString).Rows(0)("VeiculoTP"))
        Assert.Equal({"MARIA"}, Valores(saidas.saidas_Vitima_Ocorrencia(oco.ToString), "VitimaNM"))
        Assert.Equal({veiculoID.ToString}, Valores(saidas.saidas_Veiculo_Ocorrencia(oco.ToString), "veiculoID"))
        ' The expected text keeps two leading spaces before "(11)", as the query builds it.
        Assert.Equal("  (11)5550001", saidas.saidas_Profissional_Veiculo(oco.ToString, veiculoID.ToString, "1").Rows(0)("telProf"))
        ' The doctor and the TARM are each found by the occurrence alone and named "TESTE " plus
        ' their uppercased nickname.
        Assert.Equal("TESTE " & medico, saidas.saidas_Busca_MedicoRegulador(oco.ToString).Rows(0)("NOME"))
        Assert.Equal("TESTE " & tarm, saidas.saidas_Busca_Tarm(oco.ToString).Rows(0)("NOME"))
        Assert.Equal(apelido, saidas.saidas_busca_apelido_ocorrencia(oco.ToString).Rows(0)("OcorrenciaApelido"))
    End Sub

    <Fact>
    Public Sub Saidas_pesquisa_de_veiculos_por_tipo_e_situacao()
        Ocorrencia(Now)
        Dim ocupado = Veiculo("O"), livre = Veiculo("L")
        ' An open link made ten minutes ago marks the occupied vehicle as serving this occurrence.
        Vinculo(ocupado, Nothing, 10)
        Banco.Executa("INSERT INTO OcorrenciaMovimentacao (OcorrenciaID, VeiculoSEQ, VeiculoID, EnvioEquipeDT) VALUES (@o, 1, @v, '2024-01-15T10:00:00')", "@o", oco, "@v", ocupado)
        Assert.Contains("USB", Valores(saidas.saidas_lista_VeiculoTP(), "COD"))
        Assert.Equal("OCUPADO", saidas.saidas_lista_VeiculoST().Rows.Cast(Of DataRow).Single(Function(r) r("Cod").ToString = "O")("Descricao"))

        ' The search by type USB and status O must give COD_OCORRENCIA for the occupied vehicle
        ' and leave out the free one.
        Dim linhas = saidas.saidas_pesquisa_veiculo("USB", "O").Rows.Cast(Of DataRow)
        Assert.Equal(oco, CLng(linhas.Single(Function(r) CInt(r("VeiculoID")) = ocupado)("COD_OCORRENCIA")))
        Assert.DoesNotContain(livre.ToString, linhas.Select(Function(r) r("VeiculoID").ToString))
        ' With "0" for both type and status, the free vehicle is listed too, so "0" applies no
        ' filter.
        Assert.Contains(livre.ToString, Valores(saidas.saidas_pesquisa_veiculo("0", "0"), "VeiculoID"))
        Dim movimento = saidas.saidas_pesquisa_veiculo_ocorrencia_movimentacao(oco.ToString, ocupado.ToString).Rows.Cast(Of DataRow).Single()
        Assert.Equal(New DateTime(2024, 1, 15, 10, 0, 0), movimento("ENVIO_EQUIPE"))
        Assert.Equal(apelido, movimento("APELIDO"))
    End Sub

    <Fact>
    Public Sub Controle_de_veiculos_e_solicitacoes_pendentes()
        Ocorrencia(Now)
        ' Four vehicles are created: free, yard, inactive yard and occupied. Each list must
        ' contain only its own status and, for the yard, only active rows.
        Dim livre = Veiculo("L"), patio = Veiculo("P"), patioInativo = Veiculo("P", 0), ocupado = Veiculo("O")
        Assert.Contains(livre.ToString, Valores(veiculo_controle.controle_Livre(), "VeiculoID"))
        Assert.Contains(patio.ToString, Valores(veiculo_controle.controle_Patio(), "VeiculoID"))
        Assert.DoesNotContain(patioInativo.ToString, Valores(veiculo_controle.controle_Patio(), "VeiculoID"))
        Assert.Contains(ocupado.ToString, Valores(veiculo_controle.controle_Ocupado(), "VeiculoID"))

        ' A closed link five minutes ago and an open one ten minutes ago, both to the same
        ' occurrence. Vinculo_1 must still return that occurrence only once.
        Vinculo(ocupado, "F", 5)
        Vinculo(ocupado, Nothing, 10)
        Assert.Equal({oco.ToString}, Valores(veiculo_controle.controle_Ocupado_Vinculo_1(ocupado.ToString), "OcorrenciaID"))
        ' Vinculo_2 reads the TMP link table, so it needs its own row there.
        Banco.Executa("INSERT INTO FORMEQUIPE_TMP_OcorrenciaVeiculoProfissional (OcorrenciaID, VeiculoID) VALUES (@o, @v)", "@o", oco, "@v", ocupado)
        Assert.Equal({oco.ToString}, Valores(veiculo_controle.controle_Ocupado_Vinculo_2(ocupado.ToString), "OcorrenciaID"))

        ' Two requests are made: sequence 1 with StatusEnvio 0 and sequence 2 (USA) with
        ' StatusEnvio 2. Only sequence 1 is expected among the pending requests.
        Banco.Executa("INSERT INTO FORMEQUIPE_SolicitacaoVeiculo (OcorrenciaID, VeiculoTP, VeiculoSEQ, RegistroDT, StatusEnvio) VALUES (@o, 'USB', 1, GETDATE(), 0) " &
                      "INSERT INTO FORMEQUIPE_SolicitacaoVeiculo (OcorrenciaID, VeiculoTP, VeiculoSEQ, RegistroDT, StatusEnvio) VALUES (@o, 'USA', 2, GETDATE(), 2)", "@o", oco)
        Dim pendentes = veiculo_controle.controle_Solicitacoes().Rows.Cast(Of DataRow).Where(Function(r) CLng(r("OcorrenciaID")) = oco).ToList
        ' Each row is joined as sequence|risk abbreviation|municipality|status. Risk 1 and the
        ' occurrence's municipality give "1|VERM|SÃO PAULO|0".
        Assert.Equal({"1|VERM|SÃO PAULO|0"}, pendentes.Select(Function(r) r("VeiculoSEQ") & "|" & r("RISCOABREV") & "|" & r("Municipio") & "|" & r("StatusEnvio")))
        Dim oc = veiculo_controle.controle_Busca_OcoApelido(oco.ToString).Rows(0)
        Assert.Equal({apelido, "#FF0000"}, {oc("OcorrenciaApelido"), oc("RISCOCOR")}.Select(Function(v) v.ToString))
    End Sub

    <Fact>
    Public Sub Mensagens_do_operador_com_status()
        Operadores.Cria("TARM", 0)
        Dim de = Operadores.UltimoID
        Operadores.Cria("MEDICO", 0)
        Dim para = Operadores.UltimoID
        ' The first message has REQUISICAO_STATUS 'N' and the reply has none (NULL).
        Banco.Executa("INSERT INTO SERVICO_MENSAGENS_INSTANTANEAS (DE_OPERADORID, PARA_OPERADORID, MENSAGEMDS, REQUISICAO_STATUS, DTHR) VALUES (@de, @para, 'OLA', 'N', GETDATE()) " &
                      "INSERT INTO SERVICO_MENSAGENS_INSTANTANEAS (DE_OPERADORID, PARA_OPERADORID, MENSAGEMDS, DTHR) VALUES (@para, @de, 'SEM STATUS', GETDATE())", "@de", de, "@para", para)
        ' Both the receiver and the sender see only "OLA". The query returns messages in either
        ' direction but leaves out those with no status.
        Assert.Equal({"OLA"}, Valores(smi.smi_verifica_mensagens(para.ToString), "MENSAGEMDS"))
        Assert.Equal({"OLA"}, Valores(smi.smi_verifica_mensagens(de.ToString), "MENSAGEMDS"))
    End Sub

    <Fact>
    Public Sub Permissoes_ADM_habilitadas_do_perfil()
        Operadores.Cria("ADM", 1)
        Dim id = Operadores.UltimoID
        Dim perfil = Banco.Valor("INSERT INTO CA_Perfil (PERFILNM, RegAtivo) VALUES (@p, 1) SELECT SCOPE_IDENTITY()", "@p", p)
        ' Of three default permissions, only btnOperador has module ADM and flag 'E'. The
        ' operator's profile is switched to the new one in the same batch.
        Banco.Executa("INSERT INTO CA_PerfilPermissaoPadrao VALUES (@f, 'btnOperador', 'ADM', 'E') INSERT INTO CA_PerfilPermissaoPadrao VALUES (@f, 'btnVeiculo', 'ADM', 'D') " &
                      "INSERT INTO CA_PerfilPermissaoPadrao VALUES (@f, 'btnPesquisa', 'PESQUISA', 'E') UPDATE OperadoresDados SET PerfilCod = @f WHERE OperadorID = @id", "@f", perfil, "@id", id)
        Assert.Equal({"btnOperador"}, Valores(usuario_permissao.UsuarioPermissao(id.ToString), "AcessoCOD"))
        ' Dispose does not touch these tables, so the test removes the profile's permissions and
        ' then the profile itself.
        Banco.Executa("DELETE FROM CA_PerfilPermissaoPadrao WHERE PerfilCOD = @f DELETE FROM CA_Perfil WHERE PERFILCOD = @f", "@f", perfil)
    End Sub

    <Fact>
    Public Sub Operador_conectado_sai_e_fecha_so_o_proprio_log()
        Operadores.Cria("TARM", 0)
        Dim id = Operadores.UltimoID
        Operadores.Cria("TARM", 0)
        Dim outro = Operadores.UltimoID
        ' A random second within 15 January 2024, for example 3600 gives 09:00:00. The same value
        ' is written to both operators' logs and compared back exactly.
        Dim entrada = New DateTime(2024, 1, 15, 8, 0, 0).AddSeconds(sorteio.Next(86400))
        Banco.Executa("UPDATE OperadoresDados SET Logado = 1 WHERE OperadorID = @id INSERT INTO OperadoresLogados (OperadorID, LogDT) VALUES (@id, @e) " &
                      "INSERT INTO OperadoresLogs (OperadorID, LogIniDT, MovimentacaoDTHR) VALUES (@id, @e, @e) INSERT INTO OperadoresLogs (OperadorID, LogIniDT, MovimentacaoDTHR) VALUES (@outro, @e, @e)",
                      "@id", id, "@outro", outro, "@e", entrada)
        Assert.Equal(entrada, usuario_conectado_selecao.UsuarioConectadoSelecao(id.ToString).Rows(0)("LogDT"))

        ' UsuarioSair returns 2 for this setup. Afterwards the session row is gone, Logado is 0
        ' and only this operator's log has LogSaiDT.
        Assert.Equal(2, usuario_sair.UsuarioSair(id.ToString))
        Assert.Equal(0, usuario_conectado_selecao.UsuarioConectadoSelecao(id.ToString).Rows.Count)
        Assert.Equal(0, CInt(Banco.Valor("SELECT Logado FROM OperadoresDados WHERE OperadorID = @id", "@id", id)))
        Assert.IsType(Of DateTime)(Banco.Valor("SELECT LogSaiDT FROM OperadoresLogs WHERE OperadorID = @id", "@id", id))
        Assert.Equal(DBNull.Value, Banco.Valor("SELECT LogSaiDT FROM OperadoresLogs WHERE OperadorID = @id", "@id", outro))
        ' Sair, called next, must also leave the other operator's open log without an exit time.
        sair.Sair(id)
        Assert.Equal(DBNull.Value, Banco.Valor("SELECT LogSaiDT FROM OperadoresLogs WHERE OperadorID = @id", "@id", outro))
    End Sub

    <Fact>
    Public Sub Integracao_siclos_le_vitima_e_local_da_ocorrencia()
        Ocorrencia(Now)
        ' The victim id comes back from SCOPE_IDENTITY and is passed as text, the way
        ' Busca_Dados_Vitima takes it.
        Dim vitima = Banco.Valor("INSERT INTO Vitimas (OcorrenciaID, VitimaNM, Sexo, NascimentoDT) VALUES (@o, 'MARIA', 'F', '1980-05-17T00:00:00') SELECT SCOPE_IDENTITY()", "@o", oco).ToString
        Dim v = CType(integracao_siclos.Busca_Dados_Vitima(oco.ToString, vitima), DataTable).Rows(0)
        ' The birth date is compared through ToString on both sides under the pt-BR culture set in
        ' New.
        Assert.Equal({"MARIA", "F", New DateTime(1980, 5, 17).ToString}, {v("VitimaNM"), v("Sexo"), v("NascimentoDT")}.Select(Function(x) x.ToString))
        Dim o = CType(integracao_siclos.Busca_Dados_Ocorrencia(oco.ToString), DataTable).Rows(0)
        Assert.Equal({"3550308", "35"}, {o("municipioID"), o("estadoID")}.Select(Function(x) x.ToString))
    End Sub

    <Fact>
    Public Sub Pesquisa_de_ocorrencias_por_telefone_operador_e_numero()
        Operadores.Cria("TARM", 0)
        Dim id = Operadores.UltimoID
        Ocorrencia(New DateTime(2024, 1, 15, 10, 0, 0))
        ' The position row sends the occurrence to the new operator, which the operator filter of
        ' the search relies on.
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, VitimaID, OperadorOrigem, OperadorDestino) VALUES (@o, 1, 94, @id)", "@o", oco, "@id", id)
        Dim nomes = Valores(pesquisa.pesq_lista_operador(), "OperadorID")
        Assert.Contains(id.ToString, nomes)
        ' The operator list must include the new TARM and must not include id 93.
        Assert.DoesNotContain("93", nomes)

        Dim tel = Right(oco.ToString, 8), numero = Right(oco.ToString, 4)
        ' Four searches cover DDD and phone with the operator, the phone with operator "0", only
        ' the operator, and neither. Each uses the day 2024/01/15 and the last four digits as the
        ' number.
        For Each busca In {({"11", tel, id.ToString}), ({"11", tel, "0"}), ({"", "", id.ToString}), ({"", "", "0"})}
            Dim achadas = pesquisa.pesq_resultado_pesquisa(busca(0), busca(1), busca(2), "2024/01/15", "2024/01/15", numero)
            Assert.Contains(oco.ToString, Valores(achadas, "OcorrenciaID"))
        Next
        ' The same phone on the next day finds nothing, so the date range is applied even when the
        ' phone matches.
        Assert.Equal(0, pesquisa.pesq_resultado_pesquisa("11", tel, "0", "2024/01/16", "2024/01/16", numero).Rows.Count)
    End Sub

    <Fact>
    Public Sub Parametros_do_sistema_aparados()
        ' The stored values are trimmed before comparison, so each cl_geral method must return its
        ' parameter without surrounding spaces.
        Dim valor = Function(chave As String) Banco.Valor("SELECT Valor FROM ParametrosSistema WHERE Chave = @c", "@c", chave).ToString.Trim
        Assert.Equal(valor("GRID-LINHAS-PAGINA"), cl_geral.intNumeroRegistroPagina().Rows(0)("VALOR"))
        Assert.Equal(valor("HTTP-GRAVADOR"), cl_geral.busca_http_gravador().Rows(0)("VALOR"))
        Assert.Equal(valor("HTTP-BUSCA-GRAVACAO"), cl_geral.busca_http_gravador_gravacao().Rows(0)("VALOR"))
        Assert.Equal(valor("HTTP-DRAROVAN"), cl_geral.busca_http_drarovan().Rows(0)("VALOR"))
    End Sub

    <Fact>
    Public Sub LogarErro_acrescenta_um_bloco_ao_arquivo_do_dia_do_operador()
        ' The folder ends in a separator because LogarErro receives it as the start of the file
        ' path. The name uses p so runs do not collide.
        Dim pasta = IO.Path.Combine(IO.Path.GetTempPath(), p) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(pasta)
        ' On Mono, setting HttpContext.Current puts the web configuration in place of App.config for
        ' the whole domain, so the request runs in a domain of its own.
        Dim dominio = AppDomain.CreateDomain("requisicao", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            dominio.SetData("pasta", pasta)
            ' DoCallBack needs a Shared method without arguments, so the folder travels through
            ' SetData and GetData in the new domain.
            dominio.DoCallBack(AddressOf RequisicaoComErros)
        Finally
            ' The domain is unloaded in Finally, so a failing call does not leave it, and the
            ' configuration it carries, behind.
            AppDomain.Unload(dominio)
        End Try
        ' The file name is "LOG_ERRO_", then the day as ddMMyyyy, then the operator "37", then
        ' ".txt". On 15 January 2024 that is LOG_ERRO_1501202437.txt.
        Dim texto = IO.File.ReadAllText(pasta & "LOG_ERRO_" & Now.ToString("ddMMyyyy") & "37.txt")
        ' Two calls on the same day for the same operator must append two blocks to one file, each
        ' with one Data/Hora line.
        Assert.Equal(2, Regex.Matches(texto, "Data/Hora    : \d\d/\d\d/\d{4} \d\d:\d\d:\d\d").Count)
        ' The block writes an empty "Linha" label followed by the line text on its own line, then
        ' the nickname.
        Assert.Contains("Objeto       : ficha" & vbNewLine & "Descricao    : falhou" & vbNewLine & "Linha        : " & vbNewLine & "linha 1" & vbNewLine & "APELIDO ERRO : maria", texto)
        Assert.Contains("Objeto       : monitor", texto)
        ' The folder is removed only after the assertions pass.
        IO.Directory.Delete(pasta, True)
    End Sub

    ''' <summary>Two errors logged during a request of operator 37, as a page logs them.</summary>
    Private Shared Sub RequisicaoComErros()
        Dim pasta = CStr(AppDomain.CurrentDomain.GetData("pasta"))
        ' A bare request with an InProc session container is enough for LogarErro to read Session
        ' through HttpContext.Current.
        Dim contexto As New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New IO.StringWriter()))
        SessionState.SessionStateUtility.AddHttpSessionStateToContext(contexto,
            New SessionState.HttpSessionStateContainer("s", New SessionState.SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True,
                                                       HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False))
        ' The session holds the same operator id that is passed to LogarErro, which the file name
        ' takes.
        contexto.Session("OperadorID1") = "37"
        HttpContext.Current = contexto
        Erro.LogarErro("ficha", "falhou", "linha 1", "37", "maria", pasta)
        Erro.LogarErro("monitor", "de novo", "linha 2", "37", "maria", pasta)
    End Sub

    <Fact>
    Public Sub Operador_criado_pelo_administrador_com_codigo_do_contador()
        ' The new operator's code comes from the counter in ParametrosGerais, and reading it must
        ' leave the stored value equal to the returned id.
        Dim id = adm.Seleciona_Codigo_Operador()
        Assert.Equal(id, CInt(Banco.Valor("SELECT OperadorID FROM ParametrosGerais")))
        Dim nick = "a" & p
        Assert.Equal(0, adm.Verifica_Existe(nick).Rows.Count)
        ' The insert must report one row. Its arguments are the id, name, nickname, type, date,
        ' access, active flag, password and a last flag.
        Assert.Equal(1, adm.ro_Insere_Operador(id.ToString, "OPERADOR " & p, nick, "TARM", "2024-01-15T08:30:00", "1", "0", "cifra", "1"))
        Assert.Equal(id.ToString, adm.Verifica_Existe(nick).Rows(0)("OperadorID").ToString)
        ' The update takes no password, so Senha must still be "cifra" while name, type, date and
        ' flags change.
        Assert.Equal(1, adm.ro_Atualiza_Operador(id.ToString, "OPERADOR " & p & " B", nick, "MEDICO", "2024-01-16T09:00:00", "1", "1", "0"))
        Dim linha = adm.ro_Info_Operador(id.ToString).Rows(0)
        Assert.Equal({"OPERADOR " & p & " B", "MEDICO", "1", "0", "cifra"}, {linha("OperadorNM"), linha("ProfisionalTP"), linha("AcessoTP"), linha("RegAtivo"), linha("Senha")}.Select(Function(v) v.ToString))
        Assert.Equal(New DateTime(2024, 1, 16, 9, 0, 0), linha("RegistroDT"))

        Dim lista = Valores(adm.ro_Cadastro_Lista_Operador("1"), "OperadorID")
        Assert.Contains(id.ToString, lista)
        ' The list for "1" includes the new operator but neither id 1 nor id 93.
        Assert.DoesNotContain("1", lista)
        Assert.DoesNotContain("93", lista)
        Assert.Contains("ADMINISTRADOR", Valores(adm.ro_Cadastro_Lista_Perfil(), "PERFILNM"))
        Dim tipos = Valores(adm.ro_Cadastro_Lista_Tipo_Profissional(), "ProfissionalTP")
        Assert.Contains("TARM", tipos)
        ' TARM must be offered as a professional type and ENF must not.
        Assert.DoesNotContain("ENF", tipos)
    End Sub

End Class
