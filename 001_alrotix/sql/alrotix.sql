-- =====================================================================================
-- alrotix.sql: the application's main database (connection string SQLConnectionString,
-- Initial Catalog alrotix), in SQL Server's dialect (T-SQL).
--
-- Holds every table and column that the code uses (001_alrotix/src,
-- including Classes/, and 003_gravador/src), the columns and rows that Estrutura.vb's update
-- routines would add (so that on this database they change nothing), the five stored
-- procedures of relatorio.aspx.vb, and the system rows the code reads. No sample occurrences.
--
-- Run it while connected to the database alrotix; batches are separated by GO lines.
-- The file is UTF-8; text literals with accents are plain '...' literals (the database uses a
-- Latin1, case-insensitive collation, as the code's mixed-case names require).
--
-- Conventions:
--   * OcorrenciaID, and every column holding an occurrence id, is bigint (yyMMdd + 4 digits).
--   * A key column that the code's inserts leave out is int IDENTITY(1,1); a key the code
--     supplies (or never inserts) is a plain PRIMARY KEY.
--   * Flags (RegAtivo, RegSistema, RegistroST, Logado, ...) are int: the code compares them
--     both with 1 and with '1'.
--   * Ids and codes stored as numbers are int even where the code passes them as text.
--   * No foreign keys, no indexes other than primary keys, no triggers.
-- =====================================================================================

-- -------------------------------------------------------------------------------------
-- Parameters
-- -------------------------------------------------------------------------------------

CREATE TABLE [dbo].[ParametrosSistema] (
    [Chave] nvarchar(50) NOT NULL,
    [Valor] nvarchar(255) NULL,
    CONSTRAINT [PK_ParametrosSistema] PRIMARY KEY ([Chave])
)
GO

-- One row. VersaoSistema is checked for '1.4.5'; OcorrenciaID is the daily occurrence counter
-- (last 4 digits of the id), OperadorID the last operator id handed out by adm.Master,
-- UNICD_ID the last UnidadesDestino code, LigacaoTP_Padrao the default call type.
CREATE TABLE [dbo].[ParametrosGerais] (
    [VersaoSistema] nvarchar(20) NULL,
    [OcorrenciaID] bigint NULL,
    [OperadorID] int NULL,
    [UNICD_ID] int NULL,
    [LigacaoTP_Padrao] int NULL
)
GO

-- -------------------------------------------------------------------------------------
-- Operators, profiles, logs and messages
-- -------------------------------------------------------------------------------------

-- OperadorID is supplied by adm.Master (ParametrosGerais.OperadorID counter); 90-100 are
-- reserved for system operators (91-94, 98, 99 are queue destinations / system users).
CREATE TABLE [dbo].[OperadoresDados] (
    [OperadorID] int NOT NULL,
    [OperadorNM] nvarchar(100) NULL,
    [OperadorApelido] nvarchar(50) NULL,
    [ProfisionalTP] nvarchar(10) NULL,
    [Senha] nvarchar(100) NULL,
    [Logado] int NULL,
    [RegistroDT] datetime NULL,
    [RegAtivo] int NULL,
    [PerfilCod] int NULL,
    [AcessoTP] int NULL,
    [Operador_Ramal] nvarchar(10) NULL,
    CONSTRAINT [PK_OperadoresDados] PRIMARY KEY ([OperadorID])
)
GO

-- Read only by avaliacao.busca_operador ("Select OperadorNM from Operadores").
CREATE TABLE [dbo].[Operadores] (
    [OperadorID] int NOT NULL,
    [OperadorNM] nvarchar(100) NULL,
    CONSTRAINT [PK_Operadores] PRIMARY KEY ([OperadorID])
)
GO

CREATE TABLE [dbo].[OperadoresLogados] (
    [OperadorID] int NOT NULL,
    [LogDT] datetime NULL
)
GO

CREATE TABLE [dbo].[OperadoresLogs] (
    [OperadorID] int NOT NULL,
    [LogIniDT] datetime NULL,
    [IP] nvarchar(45) NULL,
    [MovimentacaoDTHR] datetime NULL,
    [LogSaiDT] datetime NULL
)
GO

CREATE TABLE [dbo].[CA_Perfil] (
    [PERFILCOD] int IDENTITY(1,1) NOT NULL,
    [PERFILNM] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_CA_Perfil] PRIMARY KEY ([PERFILCOD])
)
GO

-- ACESSOTP 'E' = enabled. AcessoModulo e.g. 'ADM', 'PESQUISA', 'OPERACAO'.
CREATE TABLE [dbo].[CA_PerfilPermissaoPadrao] (
    [PerfilCOD] int NOT NULL,
    [AcessoCOD] nvarchar(50) NOT NULL,
    [AcessoModulo] nvarchar(20) NOT NULL,
    [ACESSOTP] char(1) NULL,
    CONSTRAINT [PK_CA_PerfilPermissaoPadrao] PRIMARY KEY ([PerfilCOD], [AcessoCOD], [AcessoModulo])
)
GO

-- ProfissionalExibe: 'O' operator type, 'P' crew (Profissionais) type, 'D' both.
CREATE TABLE [dbo].[ProfissionalTP] (
    [ProfissionalTP] nvarchar(10) NOT NULL,
    [ProfissionalDS] nvarchar(100) NULL,
    [ProfissionalExibe] char(1) NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_ProfissionalTP] PRIMARY KEY ([ProfissionalTP])
)
GO

CREATE TABLE [dbo].[SERVICO_MENSAGENS_INSTANTANEAS] (
    [MENSAGEMID] int IDENTITY(1,1) NOT NULL,
    [DE_OPERADORID] int NULL,
    [PARA_OPERADORID] int NULL,
    [MENSAGEMDS] nvarchar(max) NULL,
    [REQUISICAO_STATUS] nvarchar(10) NULL,
    [DTHR] datetime NULL,
    CONSTRAINT [PK_SERVICO_MENSAGENS_INSTANTANEAS] PRIMARY KEY ([MENSAGEMID])
)
GO

CREATE TABLE [dbo].[NOTICIA] (
    [NOTICIACOD] int IDENTITY(1,1) NOT NULL,
    [TITULODS] nvarchar(255) NULL,
    [NOTICIADS] nvarchar(max) NULL,
    [FONTEDS] nvarchar(255) NULL,
    [DTHR] datetime NULL,
    [NOTICIATP] int NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_NOTICIA] PRIMARY KEY ([NOTICIACOD])
)
GO

-- -------------------------------------------------------------------------------------
-- Occurrences
-- -------------------------------------------------------------------------------------

-- EXPIRADO is the column Estrutura.CriarNovosCampos adds (ALTER TABLE ... ADD EXPIRADO INT).
CREATE TABLE [dbo].[Ocorrencia] (
    [OcorrenciaID] bigint NOT NULL,
    [DtHr] datetime NULL,
    [RegistroDT] datetime NULL,
    [TelefoneDDD] nvarchar(5) NULL,
    [TelefoneNM] nvarchar(20) NULL,
    [LigacaoTPID] int NULL,
    [RISCOCOD] int NULL,
    [Risco_Comprovado] int NULL,
    [EXPIRADO] int NULL,
    [LogradouroTP] int NULL,
    [Logradouro] nvarchar(150) NULL,
    [Numero] nvarchar(20) NULL,
    [Bairro] nvarchar(100) NULL,
    [Complemento] nvarchar(100) NULL,
    [Cod_Bairro] int NULL,
    [ReferenciaDS] nvarchar(255) NULL,
    [CEP] nvarchar(10) NULL,
    [EstadoID] nvarchar(2) NULL,
    [MunicipioID] int NULL,
    [OperadorID] int NULL,
    [OrigemOcoCOD] int NULL,
    [MotivoID] int NULL,
    [TipoID] int NULL,
    [VitimasNM] int NULL,
    [OcorrenciaApelido] nvarchar(100) NULL,
    [QueixaDS] nvarchar(max) NULL,
    [OcorrenciaFinalDT] datetime NULL,
    [Regulado] int NULL,
    CONSTRAINT [PK_Ocorrencia] PRIMARY KEY ([OcorrenciaID])
)
GO

CREATE TABLE [dbo].[OCORRENCIA_QUEIXA] (
    [OCORRENCIAID] bigint NOT NULL,
    [QUEIXADS] nvarchar(max) NULL,
    [DTHR] datetime NULL,
    [OPERADORID] int NULL
)
GO

CREATE TABLE [dbo].[Solicitante] (
    [OcorrenciaID] bigint NOT NULL,
    [SolicitanteNM] nvarchar(100) NULL,
    [TelefoneDDD] nvarchar(5) NULL,
    [TelefoneNM] nvarchar(20) NULL,
    [LogradouroTP] int NULL,
    [Logradouro] nvarchar(150) NULL,
    [Numero] nvarchar(20) NULL,
    [Bairro] nvarchar(100) NULL,
    [Complemento] nvarchar(100) NULL,
    [Cod_Bairro] int NULL,
    [ReferenciaDS] nvarchar(255) NULL,
    [CEP] nvarchar(10) NULL,
    [EstadoID] nvarchar(2) NULL,
    [MunicipioID] int NULL,
    [OperadorID] int NULL,
    [EmocionalID] int NULL,
    [RelSolicitanteVitimaID] int NULL,
    [RegistroDT] datetime NULL,
    CONSTRAINT [PK_Solicitante] PRIMARY KEY ([OcorrenciaID])
)
GO

-- Bairro holds a TB_BAIRRO.Cod_Bairro code (joined as such in cl_ficha.vb and ClFicha.vb).
CREATE TABLE [dbo].[Vitimas] (
    [VitimaID] int IDENTITY(1,1) NOT NULL,
    [OcorrenciaID] bigint NOT NULL,
    [VitimaNM] nvarchar(100) NULL,
    [CPF] nvarchar(14) NULL,
    [DocumentoTP] int NULL,
    [DocumentoNM] nvarchar(30) NULL,
    [CNS] nvarchar(15) NULL,
    [Sexo] char(1) NULL,
    [Idade] int NULL,
    [IdadeTP] int NULL,
    [NascimentoDT] datetime NULL,
    [ClassifVitimaID] int NULL,
    [LogradouroTP] int NULL,
    [Logradouro] nvarchar(150) NULL,
    [Numero] nvarchar(20) NULL,
    [Bairro] int NULL,
    [Complemento] nvarchar(100) NULL,
    [ReferenciaDS] nvarchar(255) NULL,
    [CEP] nvarchar(10) NULL,
    [MunicipioID] int NULL,
    [EstadoID] nvarchar(2) NULL,
    [TelefoneDDD] nvarchar(5) NULL,
    [TelefoneNM] nvarchar(20) NULL,
    [ImpressaoDiag] nvarchar(max) NULL,
    [RegistroDT] datetime NULL,
    CONSTRAINT [PK_Vitimas] PRIMARY KEY ([VitimaID])
)
GO

-- Exactly these six columns in this order: Ocorrencia.vb fills it with INSERT ... SELECT
-- without a column list.
CREATE TABLE [dbo].[FichaOcorrenciaVitima] (
    [OcorrenciaID] bigint NOT NULL,
    [VitimaID] int NOT NULL,
    [FichaDistancia] int NULL,
    [FichaLocal] int NULL,
    [FichaTransporte] int NULL,
    [FichaConclusao] int NULL,
    CONSTRAINT [PK_FichaOcorrenciaVitima] PRIMARY KEY ([OcorrenciaID], [VitimaID])
)
GO

CREATE TABLE [dbo].[PertencesVitima] (
    [OcorrenciaID] bigint NOT NULL,
    [VitimaID] int NOT NULL,
    [PertencesDS] nvarchar(max) NULL,
    [RegistroDT] datetime NULL
)
GO

-- Queue positions. OperadorDestino/EncaminhamentoTP hold operator ids (93 waiting, 94 queue,
-- 91 closed).
CREATE TABLE [dbo].[PosicaoOcorrencias] (
    [OcorrenciaID] bigint NOT NULL,
    [VitimaID] int NULL,
    [OrigemDTHR] datetime NULL,
    [DestinoDTHR] datetime NULL,
    [LeituraDTHR] datetime NULL,
    [OperadorOrigem] int NULL,
    [OperadorDestino] int NULL,
    [OperadorID] int NULL,
    [EncaminhamentoTP] int NULL,
    [txtOrigem] nvarchar(255) NULL,
    [txtDestino] nvarchar(255) NULL,
    [RegistroDT] datetime NULL
)
GO

CREATE TABLE [dbo].[RelacionaOcorrencias] (
    [OcorrenciaP] bigint NOT NULL,
    [OcorrenciaS] bigint NOT NULL,
    [OperadorID] int NULL,
    [RegistroDT] datetime NULL
)
GO

-- Status = LigacaoTPID of the call; QtdVezes counts calls from that number with that type.
CREATE TABLE [dbo].[TelSolicitante] (
    [TelefoneDDD] nvarchar(5) NOT NULL,
    [TelefoneNM] nvarchar(20) NOT NULL,
    [Status] int NOT NULL,
    [QtdVezes] int NULL,
    [OperadorID] int NULL,
    [RegistroDT] datetime NULL,
    CONSTRAINT [PK_TelSolicitante] PRIMARY KEY ([TelefoneDDD], [TelefoneNM], [Status])
)
GO

CREATE TABLE [dbo].[TEL_GARVEZO_TELEFONIA_END] (
    [TelefoneDDD] nvarchar(5) NOT NULL,
    [TelefoneNM] nvarchar(20) NOT NULL,
    [LogradouroTP] int NULL,
    [Logradouro] nvarchar(150) NULL,
    [Numero] nvarchar(20) NULL,
    [Bairro] nvarchar(100) NULL,
    [Cod_Bairro] int NULL,
    [ReferenciaDS] nvarchar(255) NULL,
    [MunicipioID] int NULL,
    [EstadoID] nvarchar(2) NULL,
    [OperadorID] int NULL,
    [RegistroDT] datetime NULL,
    CONSTRAINT [PK_TEL_GARVEZO_TELEFONIA_END] PRIMARY KEY ([TelefoneDDD], [TelefoneNM])
)
GO

CREATE TABLE [dbo].[TEL_PRESTADORA_TELEFONIA_END] (
    [TelefoneDDD] nvarchar(5) NOT NULL,
    [TelefoneNM] nvarchar(20) NOT NULL,
    [LogradouroTP] int NULL,
    [Logradouro] nvarchar(150) NULL,
    [Numero] nvarchar(20) NULL,
    [Bairro] nvarchar(100) NULL,
    [Cod_Bairro] int NULL,
    [ReferenciaDS] nvarchar(255) NULL,
    [MunicipioID] int NULL,
    CONSTRAINT [PK_TEL_PRESTADORA_TELEFONIA_END] PRIMARY KEY ([TelefoneDDD], [TelefoneNM])
)
GO

CREATE TABLE [dbo].[ProgramaSaude] (
    [ProgramaSaudeCOD] int NOT NULL,
    [ProgramaSaudeDS] nvarchar(100) NULL,
    CONSTRAINT [PK_ProgramaSaude] PRIMARY KEY ([ProgramaSaudeCOD])
)
GO

CREATE TABLE [dbo].[TelProgramaSaude] (
    [TelProgramaSaudeDDD] nvarchar(5) NOT NULL,
    [TelProgramaSaudeNM] nvarchar(20) NOT NULL,
    [PacienteNM] nvarchar(100) NULL,
    [PacienteCNS] nvarchar(15) NULL,
    [ProgramaSaudeCOD] int NULL
)
GO

-- Structured evaluation answers (frm_Avaliacao_Estruturada / avaliacao.vb).
CREATE TABLE [dbo].[QuestionarioRespostas] (
    [OcorrenciaID] bigint NOT NULL,
    [VitimaID] int NULL,
    [FichaNM] int NULL,
    [QuestionarioID] int NULL,
    [TPAMBIENTEID] int NULL,
    [GRPPERGUNTAID] int NULL,
    [PERGUNTAID] int NULL,
    [ALTERNATIVAID] int NULL,
    [PERGUNTATX] nvarchar(500) NULL,
    [QUESTTABELAID] int NULL,
    [ITENSTABELAID] int NULL,
    [IgualAnterior] int NULL,
    [OperadorID] int NULL,
    [QUESTFINALIZADT] datetime NULL,
    [RegistroDT] datetime NULL
)
GO

CREATE TABLE [dbo].[QUEST_PERGUNTA] (
    [PERGUNTAID] int NOT NULL,
    [PERGUNTADS] nvarchar(255) NULL,
    CONSTRAINT [PK_QUEST_PERGUNTA] PRIMARY KEY ([PERGUNTAID])
)
GO

CREATE TABLE [dbo].[QUEST_ALTERNATIVA] (
    [ALTERNATIVAID] int NOT NULL,
    [ALTERNATIVADS] nvarchar(255) NULL,
    [QUESTIONARIOID] int NULL,
    [PERGUNTAID] int NULL,
    [ALTERNATIVAST] int NULL,
    [ALTERNATIVASQ] int NULL,
    CONSTRAINT [PK_QUEST_ALTERNATIVA] PRIMARY KEY ([ALTERNATIVAID])
)
GO

-- STATUS: 'N' pending, 'A' superseded.
CREATE TABLE [dbo].[HISTORICO_DECISAO_GESTORA] (
    [DECISAOID] int IDENTITY(1,1) NOT NULL,
    [OCORRENCIAID] bigint NOT NULL,
    [VITIMAID] int NULL,
    [DECISAO_GESTORAID] int NULL,
    [OPERADORID_DECISAO_GESTORAID] int NULL,
    [DTHR_DECISAO_GESTORAID] datetime NULL,
    [DESTINOID] int NULL,
    [OPERADORID_DESTINOID] int NULL,
    [DTHR_DESTINOID] datetime NULL,
    [INTERCORRENCIAID] int NULL,
    [OPERADORID_INTERCORRENCIAID] int NULL,
    [DTHR_INTERCORRENCIAID] datetime NULL,
    [OBSERVACAO] nvarchar(max) NULL,
    [STATUS] char(1) NULL,
    CONSTRAINT [PK_HISTORICO_DECISAO_GESTORA] PRIMARY KEY ([DECISAOID])
)
GO

CREATE TABLE [dbo].[HISTORICO_CONDUTA] (
    [OCORRENCIAID] bigint NOT NULL,
    [VITIMAID] int NULL,
    [VEICULOID] int NULL,
    [DTHR_CONDUTA] datetime NULL,
    [OBS_MEDICO] nvarchar(max) NULL,
    [OBS_ENFERMAGEM] nvarchar(max) NULL
)
GO

-- AVALICAO (sic) is the column name the code uses.
CREATE TABLE [dbo].[OCORRENCIA_AVALIACAO_INICIAL] (
    [OCORRENCIAID] bigint NOT NULL,
    [VITIMAID] int NULL,
    [OPERADORID] int NULL,
    [DTHR] datetime NULL,
    [AVALICAO] nvarchar(max) NULL
)
GO

-- CID_TP: 'I' initial hypothesis, 'F' final.
CREATE TABLE [dbo].[OCORRENCIA_AVALIACAO_PACIENTE_CID] (
    [OCORRENCIAID] bigint NOT NULL,
    [VITIMAID] int NULL,
    [OPERADORID] int NULL,
    [CID] nvarchar(10) NULL,
    [DTHR] datetime NULL,
    [CID_TP] char(1) NULL
)
GO

-- REGISTROST 1 = requested, otherwise cancelled.
CREATE TABLE [dbo].[ocorrencia_apoio_solicitado] (
    [APOIOCD] int NOT NULL,
    [OCORRENCIAID] bigint NOT NULL,
    [REGISTROST] int NULL,
    [APOIODTHR] datetime NULL
)
GO

-- -------------------------------------------------------------------------------------
-- Dispatch: vehicle requests, crews, movements
-- -------------------------------------------------------------------------------------

-- StatusEnvio: 0 pending, 4 taken by a radio operator (OPERADORID_ENVIO), 1 sent,
-- 2/3/5 inactive. CancelTP: CancelamentoTP code.
CREATE TABLE [dbo].[FORMEQUIPE_SolicitacaoVeiculo] (
    [SolicitacaoID] int IDENTITY(1,1) NOT NULL,
    [OcorrenciaID] bigint NOT NULL,
    [VeiculoTP] nvarchar(3) NULL,
    [VeiculoSEQ] int NULL,
    [MensagemDS] nvarchar(255) NULL,
    [RegistroDT] datetime NULL,
    [OperadorID] int NULL,
    [StatusEnvio] int NULL,
    [CancelTP] int NULL,
    [OPERADORID_ENVIO] int NULL,
    CONSTRAINT [PK_FORMEQUIPE_SolicitacaoVeiculo] PRIMARY KEY ([SolicitacaoID])
)
GO

-- Status NULL = active link, 'R' also current.
CREATE TABLE [dbo].[FORMEQUIPE_OcorrenciaVeiculoProfissional] (
    [OcorrenciaID] bigint NOT NULL,
    [VeiculoID] int NULL,
    [VeiculoSEQ] int NULL,
    [ProfissionalID] int NULL,
    [Status] char(1) NULL,
    [RegistroDT] datetime NULL
)
GO

CREATE TABLE [dbo].[FORMEQUIPE_TMP_OcorrenciaVeiculoProfissional] (
    [OcorrenciaID] bigint NULL,
    [VeiculoID] int NULL,
    [ProfissionalID] int NULL,
    [RegistroDT] datetime NULL
)
GO

CREATE TABLE [dbo].[OcorrenciaMovimentacao] (
    [OcorrenciaID] bigint NOT NULL,
    [VeiculoSEQ] int NULL,
    [VeiculoID] int NULL,
    [EnvioEquipeDT] datetime NULL,
    [SaidaBaseDT] datetime NULL,
    [ChegadaLocalDT] datetime NULL,
    [SaidaLocalDT] datetime NULL,
    [ChegadaDestinoDT] datetime NULL,
    [RetornoDestinoDT] datetime NULL,
    [ChegadaBaseDT] datetime NULL
)
GO

-- -------------------------------------------------------------------------------------
-- Response times (as Estrutura.CriarNovasTabelas declares them, OCORRENCIA_ID bigint)
-- -------------------------------------------------------------------------------------

CREATE TABLE [dbo].[TEMPO_RESPOSTA] (
    [COD_TEMPO_RESP] int IDENTITY(1,1) NOT NULL,
    [DT_INICIO] datetime NULL,
    [DT_FIM] datetime NULL,
    [FINALIZADO] int NULL,
    [OCORRENCIA_ID] bigint NULL,
    [GUID] uniqueidentifier NULL DEFAULT (newid()),
    [ATIVO] int NULL,
    CONSTRAINT [PK_TEMPO_RESPOSTA_] PRIMARY KEY ([COD_TEMPO_RESP])
)
GO

CREATE TABLE [dbo].[TEMPO_RESP_ITENS] (
    [COD_TEMP_RESP_ITEM] int IDENTITY(1,1) NOT NULL,
    [COD_EVENTO_INICIO] int NULL,
    [COD_EVENTO_FIM] int NULL,
    [COD_USUARIO_INICIO] int NULL,
    [COD_USUARIO_FIM] int NULL,
    [DT_INICIO_EVENTO] datetime NULL,
    [DT_FINAL_EVENTO] datetime NULL,
    [COD_TEMPO_RESP] int NULL,
    [COD_EQUIPE] int NULL,
    [ATIVO] int NULL,
    CONSTRAINT [PK_TEMPO_RESP_ITENS] PRIMARY KEY ([COD_TEMP_RESP_ITEM])
)
GO

-- -------------------------------------------------------------------------------------
-- Integrations
-- -------------------------------------------------------------------------------------

-- MP3 holds the recording; kept to the plain types of this file (nvarchar(max)); nothing in
-- the code writes or decodes it.
CREATE TABLE [dbo].[INT_GRAVADOR] (
    [ocorrenciaID] bigint NOT NULL,
    [NomeArquivoGravacao] nvarchar(255) NOT NULL,
    [SBV] nvarchar(255) NULL,
    [SBV_Gerado] nvarchar(10) NULL,
    [MP3] nvarchar(max) NULL,
    CONSTRAINT [PK_INT_GRAVADOR] PRIMARY KEY ([NomeArquivoGravacao])
)
GO

CREATE TABLE [dbo].[INT_FB] (
    [fbID] int NOT NULL,
    [ocorrenciaID] bigint NOT NULL,
    CONSTRAINT [PK_INT_FB] PRIMARY KEY ([fbID])
)
GO

-- Admission counters per unit (AdmissaoID.vb) and CNS sequence per unit (Gera_CNS.vb).
CREATE TABLE [dbo].[OBS_PARAMETROS] (
    [UNICODUNID] int NOT NULL,
    [ADMISSAOSEQ] int NULL,
    CONSTRAINT [PK_OBS_PARAMETROS] PRIMARY KEY ([UNICODUNID])
)
GO

CREATE TABLE [dbo].[OBS_TAS] (
    [UNICODUNID] int NOT NULL,
    [CNSSEQ] nvarchar(7) NULL,
    [NTAS] nvarchar(6) NULL,
    CONSTRAINT [PK_OBS_TAS] PRIMARY KEY ([UNICODUNID])
)
GO

-- -------------------------------------------------------------------------------------
-- Look-ups
-- -------------------------------------------------------------------------------------

CREATE TABLE [dbo].[LigacaoTP] (
    [LigacaoTPID] int IDENTITY(1,1) NOT NULL,
    [LigacaoTPDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_LigacaoTP] PRIMARY KEY ([LigacaoTPID])
)
GO

CREATE TABLE [dbo].[OrigemOco] (
    [OrigemOcoCOD] int IDENTITY(1,1) NOT NULL,
    [OrigemOcoDS] nvarchar(100) NULL,
    [OrigemOcoNumero] int NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_OrigemOco] PRIMARY KEY ([OrigemOcoCOD])
)
GO

CREATE TABLE [dbo].[Tipo] (
    [TipoID] int IDENTITY(1,1) NOT NULL,
    [TipoDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_Tipo] PRIMARY KEY ([TipoID])
)
GO

CREATE TABLE [dbo].[Motivo] (
    [MotivoID] int IDENTITY(1,1) NOT NULL,
    [MotivoDS] nvarchar(100) NULL,
    [TipoID] int NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_Motivo] PRIMARY KEY ([MotivoID])
)
GO

-- RISCOCOD 90 = new occurrence, 0 = set when a doctor takes it; REGSISTEMA 1 hides a row
-- from the selection list.
CREATE TABLE [dbo].[CLASSIFICACAO_RISCO] (
    [RISCOCOD] int NOT NULL,
    [RISCODS] nvarchar(100) NULL,
    [RISCOCOR] nvarchar(20) NULL,
    [RISCOABREV] nvarchar(10) NULL,
    [SEQ] int NULL,
    [RegistroST] int NULL,
    [REGSISTEMA] int NULL,
    CONSTRAINT [PK_CLASSIFICACAO_RISCO] PRIMARY KEY ([RISCOCOD])
)
GO

CREATE TABLE [dbo].[ClassifVitima] (
    [ClassifVitimaID] int IDENTITY(1,1) NOT NULL,
    [ClassifVitimaDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_ClassifVitima] PRIMARY KEY ([ClassifVitimaID])
)
GO

CREATE TABLE [dbo].[IdadeTP] (
    [IdadeTP] int IDENTITY(1,1) NOT NULL,
    [IdadeTPDS] nvarchar(50) NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_IdadeTP] PRIMARY KEY ([IdadeTP])
)
GO

CREATE TABLE [dbo].[TBS_Sexo] (
    [SexoCOD] char(1) NOT NULL,
    [SexoDS] nvarchar(50) NULL,
    [RegAtivo] int NULL,
    CONSTRAINT [PK_TBS_Sexo] PRIMARY KEY ([SexoCOD])
)
GO

CREATE TABLE [dbo].[Emocional] (
    [emocionalID] int IDENTITY(1,1) NOT NULL,
    [EmocionalDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    CONSTRAINT [PK_Emocional] PRIMARY KEY ([emocionalID])
)
GO

CREATE TABLE [dbo].[RelVisitanteVitima] (
    [RelVisitanteVitimaID] int IDENTITY(1,1) NOT NULL,
    [RelVisitanteVitimaDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    CONSTRAINT [PK_RelVisitanteVitima] PRIMARY KEY ([RelVisitanteVitimaID])
)
GO

-- Cod is supplied by cl_tipo_logradouro (MAX(Cod) + 1).
CREATE TABLE [dbo].[TBS_TP_Logradouro] (
    [Cod] int NOT NULL,
    [Logradouro] nvarchar(50) NULL,
    [Abreviatura] nvarchar(10) NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_TBS_TP_Logradouro] PRIMARY KEY ([Cod])
)
GO

-- Cod_Municipio is the 7-digit IBGE code; UF the 2-digit IBGE state code (TB_UF.co_uf_ibge).
CREATE TABLE [dbo].[TBS_Municipios_IBGE] (
    [Cod_Municipio] int NOT NULL,
    [Municipio] nvarchar(100) NULL,
    [UF] int NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_TBS_Municipios_IBGE] PRIMARY KEY ([Cod_Municipio])
)
GO

CREATE TABLE [dbo].[TB_UF] (
    [co_uf_ibge] int NOT NULL,
    [sg_uf] char(2) NULL,
    CONSTRAINT [PK_TB_UF] PRIMARY KEY ([co_uf_ibge])
)
GO

-- Street base; Classes/Configura.vb lists the states from SIGLA_UF.
CREATE TABLE [dbo].[LOGRADOUROS] (
    [CEP] nvarchar(8) NULL,
    [LOGRADOURO] nvarchar(150) NULL,
    [BAIRRO] nvarchar(100) NULL,
    [CIDADE] nvarchar(100) NULL,
    [SIGLA_UF] char(2) NULL
)
GO

CREATE TABLE [dbo].[TB_BAIRRO] (
    [Cod_Bairro] int IDENTITY(1,1) NOT NULL,
    [BairroDS] nvarchar(100) NULL,
    [Cod_Municipio] int NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_TB_BAIRRO] PRIMARY KEY ([Cod_Bairro])
)
GO

-- Bases (districts) of the vehicles.
CREATE TABLE [dbo].[TB_DISTRITO] (
    [DistritoCOD] int IDENTITY(1,1) NOT NULL,
    [DistritoDS] nvarchar(100) NULL,
    [Cod_Municipio] int NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    [DTHR] datetime NULL,
    CONSTRAINT [PK_TB_DISTRITO] PRIMARY KEY ([DistritoCOD])
)
GO

-- Status: 'L' free, 'P' at base (patio), 'O' busy, '-' reserved during dispatch (StatusAnt
-- and OperadorID keep the previous status and the operator holding it).
-- VeiculoEmpresa: TB_VEICULO_PROPRIEDADE code; distritocod: TB_DISTRITO code;
-- ID_VeiculoTP: numeric type written by ro_Insere_Veiculo (AVI=1 ... VTI=8).
CREATE TABLE [dbo].[Veiculos] (
    [VeiculoID] int IDENTITY(1,1) NOT NULL,
    [VeiculoTP] nvarchar(3) NULL,
    [distritocod] int NULL,
    [VeiculoDS] nvarchar(100) NULL,
    [PlacaLetra] nvarchar(3) NULL,
    [PlacaNumero] nvarchar(5) NULL,
    [Status] char(1) NULL,
    [StatusAnt] char(1) NULL,
    [VeiculoEmpresa] int NULL,
    [RegAtivo] int NULL,
    [ID_VeiculoTP] int NULL,
    [OperadorID] int NULL,
    [observacao] nvarchar(255) NULL,
    CONSTRAINT [PK_Veiculos] PRIMARY KEY ([VeiculoID])
)
GO

CREATE TABLE [dbo].[VeiculosTP] (
    [VeiculoTP] nvarchar(3) NOT NULL,
    [VeiculoDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_VeiculosTP] PRIMARY KEY ([VeiculoTP])
)
GO

CREATE TABLE [dbo].[TBS_Situacao_Veiculo] (
    [SituacaoCOD] char(1) NOT NULL,
    [SituacaoDS] nvarchar(50) NULL,
    [RegistroST] int NULL,
    CONSTRAINT [PK_TBS_Situacao_Veiculo] PRIMARY KEY ([SituacaoCOD])
)
GO

-- Allowed manual status changes: from SituacaoAtualCOD to SituacaoPossivelCOD.
CREATE TABLE [dbo].[TBS_Situacao_Condicao] (
    [SituacaoAtualCOD] char(1) NOT NULL,
    [SituacaoPossivelCOD] char(1) NOT NULL,
    CONSTRAINT [PK_TBS_Situacao_Condicao] PRIMARY KEY ([SituacaoAtualCOD], [SituacaoPossivelCOD])
)
GO

CREATE TABLE [dbo].[Historico_Situacao_Veiculo] (
    [veiculoID] int NOT NULL,
    [StatusDO] char(1) NULL,
    [StatusD1] char(1) NULL,
    [operadorID] int NULL,
    [RegistroDTHR] datetime NULL
)
GO

-- Items retained with a vehicle at a unit; DEVOLVIDO stays NULL until returned.
CREATE TABLE [dbo].[VEICULO_ITEMRETIDO] (
    [VEICULOID] int NOT NULL,
    [ITEMRETIDOCOD] int NULL,
    [UNIDADE] nvarchar(100) NULL,
    [DEVOLVIDO] datetime NULL
)
GO

-- cl_item_veiculo uses RegAtivo/AtivacaoDT, cl_cadastro uses REGISTROST/REGISTRODTHR.
CREATE TABLE [dbo].[TB_ITEM_VEICULO] (
    [ITEMVEICULOCOD] int IDENTITY(1,1) NOT NULL,
    [ITEMVEICULODS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    [REGISTROST] int NULL,
    [REGISTRODTHR] datetime NULL,
    CONSTRAINT [PK_TB_ITEM_VEICULO] PRIMARY KEY ([ITEMVEICULOCOD])
)
GO

CREATE TABLE [dbo].[TB_VEICULO_PROPRIEDADE] (
    [PROPRIEDADECOD] int IDENTITY(1,1) NOT NULL,
    [PROPRIEDADEDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_TB_VEICULO_PROPRIEDADE] PRIMARY KEY ([PROPRIEDADECOD])
)
GO

CREATE TABLE [dbo].[TB_APOIO_SOLICITADO] (
    [APOIOCD] int IDENTITY(1,1) NOT NULL,
    [APOIODS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_TB_APOIO_SOLICITADO] PRIMARY KEY ([APOIOCD])
)
GO

CREATE TABLE [dbo].[Equipes] (
    [EquipeID] int IDENTITY(1,1) NOT NULL,
    [EquipeDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [RegSistema] int NULL,
    CONSTRAINT [PK_Equipes] PRIMARY KEY ([EquipeID])
)
GO

CREATE TABLE [dbo].[EquipePadrao] (
    [EquipeID] int NOT NULL,
    [ProfissionalID] int NOT NULL,
    [RegAtivo] int NULL
)
GO

-- Crew members. Status: 'D' available, 'I' unavailable, ...
CREATE TABLE [dbo].[Profissionais] (
    [ProfissionalID] int IDENTITY(1,1) NOT NULL,
    [ProfissionalNM] nvarchar(100) NULL,
    [ProfissionalTP] nvarchar(10) NULL,
    [ProfissionalCPF] nvarchar(14) NULL,
    [ProfissionalAP] nvarchar(50) NULL,
    [Status] char(1) NULL,
    [RegAtivo] int NULL,
    [ProfissionalTelefoneDDD] nvarchar(5) NULL,
    [ProfissionalTelefoneNM] nvarchar(20) NULL,
    CONSTRAINT [PK_Profissionais] PRIMARY KEY ([ProfissionalID])
)
GO

-- UnidadeCOD is supplied by the code (ParametrosGerais.UNICD_ID counter).
CREATE TABLE [dbo].[UnidadesDestino] (
    [UnidadeCOD] int NOT NULL,
    [UnidadeDS] nvarchar(150) NULL,
    [CNES] nvarchar(10) NULL,
    [LogradouroTP] int NULL,
    [Logradouro] nvarchar(150) NULL,
    [Numero] nvarchar(20) NULL,
    [Bairro] nvarchar(100) NULL,
    [MunicipioID] int NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_UnidadesDestino] PRIMARY KEY ([UnidadeCOD])
)
GO

-- Medical decision on transport ("decisão técnica").
CREATE TABLE [dbo].[TransporteDS] (
    [TransporteID] int IDENTITY(1,1) NOT NULL,
    [TransporteDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_TransporteDS] PRIMARY KEY ([TransporteID])
)
GO

CREATE TABLE [dbo].[Intercorrencias] (
    [IntercorrenciaID] int IDENTITY(1,1) NOT NULL,
    [IntercorrenciaDS] nvarchar(255) NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_Intercorrencias] PRIMARY KEY ([IntercorrenciaID])
)
GO

-- ICD-10 codes; CIDXCOD supplied by the code.
CREATE TABLE [dbo].[CIDX] (
    [CIDXCOD] nvarchar(10) NOT NULL,
    [CIDXDS] nvarchar(255) NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_CIDX] PRIMARY KEY ([CIDXCOD])
)
GO

-- Reasons for cancelling a vehicle dispatch; 55 = administrative cancellation
-- (CancelaVeiculo.aspx.vb).
CREATE TABLE [dbo].[CancelamentoTP] (
    [CancelTP] int IDENTITY(1,1) NOT NULL,
    [CancelDS] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_CancelamentoTP] PRIMARY KEY ([CancelTP])
)
GO

-- Issuers of identity documents (Vitimas.DocumentoTP).
CREATE TABLE [dbo].[TBS_Orgao_Emissor_Doc_Identidade] (
    [Cod] int IDENTITY(1,1) NOT NULL,
    [Sigla] nvarchar(20) NULL,
    [Orgao_Emissor] nvarchar(100) NULL,
    [RegAtivo] int NULL,
    [AtivacaoDT] datetime NULL,
    [InativacaoDT] datetime NULL,
    CONSTRAINT [PK_TBS_Orgao_Emissor_Doc_Identidade] PRIMARY KEY ([Cod])
)
GO

-- =====================================================================================
-- Stored procedures called by relatorio.aspx.vb (CommandType.StoredProcedure).
-- @datainicial / @datafinal arrive as 'yyyy-MM-dd' text. Each procedure covers the
-- occurrences the monitor's search lists for the same period: closed ones
-- (OcorrenciaFinalDT IS NOT NULL) whose DtHr falls on a day from @datainicial to @datafinal.
-- Each returns one result set: one row per category with its count, ordered, then a row
-- 'TOTAL' last (the page bolds the last row). CAST(... AS date) reads 'yyyy-MM-dd' the same
-- under any DATEFORMAT.
-- =====================================================================================

-- Vehicle resources sent, by vehicle type: one count per dispatched vehicle (a movement row
-- with EnvioEquipeDT set).
CREATE PROCEDURE [dbo].[sp_recurso]
    @datainicial nvarchar(10),
    @datafinal nvarchar(10)
AS
SELECT r.RECURSO, r.QUANTIDADE
FROM (
    SELECT CASE WHEN tp.VeiculoDS IS NULL THEN 1 ELSE 0 END AS ORDEM,
           ISNULL(tp.VeiculoDS, 'NÃO INFORMADO') AS RECURSO,
           COUNT(*) AS QUANTIDADE
    FROM OcorrenciaMovimentacao m
        INNER JOIN Ocorrencia o ON o.OcorrenciaID = m.OcorrenciaID
        INNER JOIN Veiculos v ON v.VeiculoID = m.VeiculoID
        LEFT JOIN VeiculosTP tp ON tp.VeiculoTP = v.VeiculoTP
    WHERE m.EnvioEquipeDT IS NOT NULL
      AND o.OcorrenciaFinalDT IS NOT NULL
      AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
      AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
    GROUP BY tp.VeiculoDS
    UNION ALL
    SELECT 2, 'TOTAL', COUNT(*)
    FROM OcorrenciaMovimentacao m
        INNER JOIN Ocorrencia o ON o.OcorrenciaID = m.OcorrenciaID
        INNER JOIN Veiculos v ON v.VeiculoID = m.VeiculoID
    WHERE m.EnvioEquipeDT IS NOT NULL
      AND o.OcorrenciaFinalDT IS NOT NULL
      AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
      AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
) AS r
ORDER BY r.ORDEM, r.RECURSO
GO

-- Victims by age range. Age in years from Vitimas.Idade and Vitimas.IdadeTP
-- (IdadeTP 1 = ANOS, 2 = MESES, 3 = DIAS, as seeded below; NULL taken as years).
CREATE PROCEDURE [dbo].[sp_faixaetaria]
    @datainicial nvarchar(10),
    @datafinal nvarchar(10)
AS
SELECT r.FAIXA AS [FAIXA ETÁRIA], r.QUANTIDADE
FROM (
    SELECT f.ORDEM, f.FAIXA, COUNT(*) AS QUANTIDADE
    FROM (
        SELECT CASE WHEN a.ANOS IS NULL THEN 6
                    WHEN a.ANOS < 1 THEN 0
                    WHEN a.ANOS < 12 THEN 1
                    WHEN a.ANOS < 18 THEN 2
                    WHEN a.ANOS < 30 THEN 3
                    WHEN a.ANOS < 60 THEN 4
                    ELSE 5 END AS ORDEM,
               CASE WHEN a.ANOS IS NULL THEN 'NÃO INFORMADA'
                    WHEN a.ANOS < 1 THEN 'MENOR DE 1 ANO'
                    WHEN a.ANOS < 12 THEN '1 A 11 ANOS'
                    WHEN a.ANOS < 18 THEN '12 A 17 ANOS'
                    WHEN a.ANOS < 30 THEN '18 A 29 ANOS'
                    WHEN a.ANOS < 60 THEN '30 A 59 ANOS'
                    ELSE '60 ANOS OU MAIS' END AS FAIXA
        FROM (
            SELECT CASE WHEN v.IdadeTP = 2 THEN v.Idade / 12
                        WHEN v.IdadeTP = 3 THEN v.Idade / 365
                        ELSE v.Idade END AS ANOS
            FROM Vitimas v
                INNER JOIN Ocorrencia o ON o.OcorrenciaID = v.OcorrenciaID
            WHERE o.OcorrenciaFinalDT IS NOT NULL
              AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
              AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
        ) AS a
    ) AS f
    GROUP BY f.ORDEM, f.FAIXA
    UNION ALL
    SELECT 7, 'TOTAL', COUNT(*)
    FROM Vitimas v
        INNER JOIN Ocorrencia o ON o.OcorrenciaID = v.OcorrenciaID
    WHERE o.OcorrenciaFinalDT IS NOT NULL
      AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
      AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
) AS r
ORDER BY r.ORDEM
GO

-- Victims by sex (TBS_Sexo).
CREATE PROCEDURE [dbo].[sp_sexo]
    @datainicial nvarchar(10),
    @datafinal nvarchar(10)
AS
SELECT r.SEXO, r.QUANTIDADE
FROM (
    SELECT CASE WHEN s.SexoDS IS NULL THEN 1 ELSE 0 END AS ORDEM,
           ISNULL(s.SexoDS, 'NÃO INFORMADO') AS SEXO,
           COUNT(*) AS QUANTIDADE
    FROM Vitimas v
        INNER JOIN Ocorrencia o ON o.OcorrenciaID = v.OcorrenciaID
        LEFT JOIN TBS_Sexo s ON s.SexoCOD = v.Sexo
    WHERE o.OcorrenciaFinalDT IS NOT NULL
      AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
      AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
    GROUP BY s.SexoDS
    UNION ALL
    SELECT 2, 'TOTAL', COUNT(*)
    FROM Vitimas v
        INNER JOIN Ocorrencia o ON o.OcorrenciaID = v.OcorrenciaID
    WHERE o.OcorrenciaFinalDT IS NOT NULL
      AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
      AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
) AS r
ORDER BY r.ORDEM, r.SEXO
GO

-- Occurrences by motive (Motivo).
CREATE PROCEDURE [dbo].[sp_motivo]
    @datainicial nvarchar(10),
    @datafinal nvarchar(10)
AS
SELECT r.MOTIVO, r.QUANTIDADE
FROM (
    SELECT CASE WHEN m.MotivoDS IS NULL THEN 1 ELSE 0 END AS ORDEM,
           ISNULL(m.MotivoDS, 'NÃO INFORMADO') AS MOTIVO,
           COUNT(*) AS QUANTIDADE
    FROM Ocorrencia o
        LEFT JOIN Motivo m ON m.MotivoID = o.MotivoID
    WHERE o.OcorrenciaFinalDT IS NOT NULL
      AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
      AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
    GROUP BY m.MotivoDS
    UNION ALL
    SELECT 2, 'TOTAL', COUNT(*)
    FROM Ocorrencia o
    WHERE o.OcorrenciaFinalDT IS NOT NULL
      AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
      AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
) AS r
ORDER BY r.ORDEM, r.MOTIVO
GO

-- Victims by profile (ClassifVitima).
CREATE PROCEDURE [dbo].[sp_perfil]
    @datainicial nvarchar(10),
    @datafinal nvarchar(10)
AS
SELECT r.PERFIL, r.QUANTIDADE
FROM (
    SELECT CASE WHEN c.ClassifVitimaDS IS NULL THEN 1 ELSE 0 END AS ORDEM,
           ISNULL(c.ClassifVitimaDS, 'NÃO INFORMADO') AS PERFIL,
           COUNT(*) AS QUANTIDADE
    FROM Vitimas v
        INNER JOIN Ocorrencia o ON o.OcorrenciaID = v.OcorrenciaID
        LEFT JOIN ClassifVitima c ON c.ClassifVitimaID = v.ClassifVitimaID
    WHERE o.OcorrenciaFinalDT IS NOT NULL
      AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
      AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
    GROUP BY c.ClassifVitimaDS
    UNION ALL
    SELECT 2, 'TOTAL', COUNT(*)
    FROM Vitimas v
        INNER JOIN Ocorrencia o ON o.OcorrenciaID = v.OcorrenciaID
    WHERE o.OcorrenciaFinalDT IS NOT NULL
      AND CAST(o.DtHr AS date) >= CAST(@datainicial AS date)
      AND CAST(o.DtHr AS date) <= CAST(@datafinal AS date)
) AS r
ORDER BY r.ORDEM, r.PERFIL
GO

-- =====================================================================================
-- System rows (data the code reads and no job writes)
-- =====================================================================================

INSERT INTO ParametrosGerais (VersaoSistema, OcorrenciaID, OperadorID, UNICD_ID, LigacaoTP_Padrao)
VALUES ('1.4.5', 0, 1, 0, 11)
GO

-- Values of the HTTP-DRAROVAN* keys are the ones Login1.AtualizaParametrosSistema writes;
-- CODIGO-CNES is the value Estrutura.AtualizaParametrosSistema would insert.
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('VERSAO-SISTEMA', 'DRAROVAN-GARVEZO 1.4.5')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('CODIGO-CNES', '999999')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('GRID-LINHAS-PAGINA', '20')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('MUNICIPIO-PADRAO', '3550308')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('CENTRAL-NOME', 'CENTRAL DE REGULAÇÃO SAMU 192 - SÃO PAULO')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('HTTP-DRAROVAN', 'http://localhost/alrotix/')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('HTTP-DRAROVAN-ADM', 'http://localhost/alrotixadm/')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('HTTP-DRAROVAN-MNT', 'http://localhost/alrotixmonitor/Monitor.aspx')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('HTTP-DRAROVAN-REL', 'http://localhost:56709/Modulos/alrotixrel/R1ChamadasRecebidas.aspx')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('HTTP-GRAVADOR', 'http://localhost/gravador/')
INSERT INTO ParametrosSistema (Chave, Valor) VALUES ('HTTP-BUSCA-GRAVACAO', 'http://localhost/gravador/busca/')
GO

-- Call types. LigacaoTPID is IDENTITY (cl_tipo_ligacao inserts without it), so the rows are
-- inserted in id order into the empty table: the comment on each row is the id it gets.
-- 11 (initial type of a new occurrence), 14, 15, 20: vehicle dispatch; 5, 9: medical
-- orientation; 2: prank call ('TROTE', looked up by name too); 2, 3, 4, 6: may be closed
-- without a Tipo; 1, 12, 13: in no report group. RegSistema 1 hides a row from the lists.
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('NÃO CLASSIFICADA', 1, 1)                      -- 1
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('TROTE', 1, 0)                                 -- 2
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('ENGANO', 1, 0)                                -- 3
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('QUEDA DE LIGAÇÃO', 1, 0)                      -- 4
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('ORIENTAÇÃO MÉDICA', 1, 0)                     -- 5
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('LIGAÇÃO MUDA', 1, 0)                          -- 6
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('INFORMAÇÃO', 1, 0)                            -- 7
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('RECLAMAÇÃO', 1, 0)                            -- 8
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('ORIENTAÇÃO SEM ENVIO DE UNIDADE', 1, 0)       -- 9
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('CONTATO ADMINISTRATIVO', 1, 0)                -- 10
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('ATENDIMENTO PRÉ-HOSPITALAR', 1, 0)            -- 11
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('OCORRÊNCIA DUPLICADA', 1, 0)                  -- 12
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('OCORRÊNCIA CANCELADA', 1, 0)                  -- 13
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('TRANSFERÊNCIA INTER-HOSPITALAR', 1, 0)        -- 14
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('TRANSPORTE SANITÁRIO', 1, 0)                  -- 15
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('OCORRÊNCIA JÁ EM ATENDIMENTO', 1, 0)          -- 16
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('ENCAMINHADA A OUTRO SERVIÇO', 1, 0)           -- 17
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('SOLICITAÇÃO DE VAGA', 1, 0)                   -- 18
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('CHAMADA DE TESTE', 1, 0)                      -- 19
INSERT INTO LigacaoTP (LigacaoTPDS, RegAtivo, RegSistema) VALUES ('APOIO A OUTRA OCORRÊNCIA', 1, 0)              -- 20
GO

-- CancelTP 55 is named by CancelaVeiculo.aspx.vb; CancelTP is IDENTITY
-- (cl_motivo_cancela_veiculo inserts without it), so the fixed id goes in with IDENTITY_INSERT.
SET IDENTITY_INSERT [dbo].[CancelamentoTP] ON
INSERT INTO CancelamentoTP (CancelTP, CancelDS, RegAtivo) VALUES (55, 'CANCELAMENTO ADMINISTRATIVO', 1)
SET IDENTITY_INSERT [dbo].[CancelamentoTP] OFF
GO

-- Tipo 14 and Motivo 96 are left out of the admin lists (cl_tipo_ocorrencia, cl_motivo_ocorrencia
-- in cl_classes.vb): system rows, whose meaning the code does not tell. They go in with their
-- fixed ids, so that no row entered through the lists is given an id the lists hide.
SET IDENTITY_INSERT [dbo].[Tipo] ON
INSERT INTO Tipo (TipoID, TipoDS, RegAtivo) VALUES (14, 'SISTEMA', 1)
SET IDENTITY_INSERT [dbo].[Tipo] OFF
SET IDENTITY_INSERT [dbo].[Motivo] ON
INSERT INTO Motivo (MotivoID, MotivoDS, TipoID, RegAtivo) VALUES (96, 'SISTEMA', 14, 1)
SET IDENTITY_INSERT [dbo].[Motivo] OFF
GO

-- Questions of the structured evaluation (questionnaire 36), by the ids frm_Avaliacao_Estruturada
-- saves them under: 202-205 the scene, 206-214 the vital signs.
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (202, 'SITUAÇÃO DA VÍTIMA')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (203, 'TIPO DA VÍTIMA')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (204, 'MECANISMO')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (205, 'LOCAL DA CENA')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (206, 'PA INICIAL')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (207, 'PA FINAL')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (208, 'FC')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (209, 'FR')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (210, 'GLASGOW')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (211, 'TEMPERATURA')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (212, 'GLICEMIA')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (213, 'ESCORE DE TRAUMA')
INSERT INTO QUEST_PERGUNTA (PERGUNTAID, PERGUNTADS) VALUES (214, 'SATO2')
GO

-- Age units used by sp_faixaetaria: 1 ANOS, 2 MESES, 3 DIAS (IDENTITY, inserted in id order).
INSERT INTO IdadeTP (IdadeTPDS, RegAtivo) VALUES ('ANOS', 1)     -- 1
INSERT INTO IdadeTP (IdadeTPDS, RegAtivo) VALUES ('MESES', 1)    -- 2
INSERT INTO IdadeTP (IdadeTPDS, RegAtivo) VALUES ('DIAS', 1)     -- 3
GO

-- The two rows Estrutura.CriarNovosCampos inserts with the EXPIRADO column.
INSERT INTO Intercorrencias (IntercorrenciaDS, RegAtivo, AtivacaoDT, InativacaoDT)
VALUES ('PACIENTE RECUSOU ATENDIMENTO', 1, NULL, NULL)
INSERT INTO Intercorrencias (IntercorrenciaDS, RegAtivo, AtivacaoDT, InativacaoDT)
VALUES ('PACIENTE APRESENTA INSTABILIDADE CLÍNICA IMPOSSIBILITANDO TRANSPORTE ENTRE UNIDADES DE SAÚDE', 1, NULL, NULL)
GO

-- Risk classes: 90 is given to every new occurrence, 0 when a doctor takes it (both system
-- rows, hidden from the selection list); the others are the classes a doctor picks.
INSERT INTO CLASSIFICACAO_RISCO (RISCOCOD, RISCODS, RISCOCOR, RISCOABREV, SEQ, RegistroST, REGSISTEMA) VALUES (1, 'VERMELHO - EMERGÊNCIA', '#FF0000', 'VERM', 1, 1, 0)
INSERT INTO CLASSIFICACAO_RISCO (RISCOCOD, RISCODS, RISCOCOR, RISCOABREV, SEQ, RegistroST, REGSISTEMA) VALUES (2, 'AMARELO - URGÊNCIA', '#FFD700', 'AMAR', 2, 1, 0)
INSERT INTO CLASSIFICACAO_RISCO (RISCOCOD, RISCODS, RISCOCOR, RISCOABREV, SEQ, RegistroST, REGSISTEMA) VALUES (3, 'VERDE - POUCO URGENTE', '#008000', 'VERD', 3, 1, 0)
INSERT INTO CLASSIFICACAO_RISCO (RISCOCOD, RISCODS, RISCOCOR, RISCOABREV, SEQ, RegistroST, REGSISTEMA) VALUES (4, 'AZUL - NÃO URGENTE', '#0000FF', 'AZUL', 4, 1, 0)
INSERT INTO CLASSIFICACAO_RISCO (RISCOCOD, RISCODS, RISCOCOR, RISCOABREV, SEQ, RegistroST, REGSISTEMA) VALUES (0, 'EM AVALIAÇÃO MÉDICA', '#808080', 'AVAL', 5, 1, 1)
INSERT INTO CLASSIFICACAO_RISCO (RISCOCOD, RISCODS, RISCOCOR, RISCOABREV, SEQ, RegistroST, REGSISTEMA) VALUES (90, 'NÃO CLASSIFICADO', '#FFFFFF', 'NC', 6, 1, 1)
GO

-- Professional types. Operators (ProfissionalExibe 'O', or 'D' for both) and crew ('P').
INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo, RegSistema) VALUES ('TARM', 'TÉCNICO AUXILIAR DE REGULAÇÃO MÉDICA', 'O', 1, 1)
INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo, RegSistema) VALUES ('MEDICO', 'MÉDICO', 'D', 1, 1)
INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo, RegSistema) VALUES ('RADOPE', 'RÁDIO OPERADOR', 'O', 1, 1)
INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo, RegSistema) VALUES ('MNTDOR', 'MONITORAMENTO', 'O', 1, 1)
INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo, RegSistema) VALUES ('ADM', 'ADMINISTRADOR', 'O', 1, 1)
INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo, RegSistema) VALUES ('ENF', 'ENFERMEIRO', 'P', 1, 1)
INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo, RegSistema) VALUES ('TECENF', 'TÉCNICO DE ENFERMAGEM', 'P', 1, 1)
INSERT INTO ProfissionalTP (ProfissionalTP, ProfissionalDS, ProfissionalExibe, RegAtivo, RegSistema) VALUES ('CONDUTOR', 'CONDUTOR SOCORRISTA', 'P', 1, 1)
GO

-- Vehicle types (codes as cl_cadastro.ro_Insere_Veiculo and the reports use them;
-- VIT/VTI are reported as USB, AVI/VIR as USA).
INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, RegSistema) VALUES ('USB', 'UNIDADE DE SUPORTE BÁSICO', 1, 1)
INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, RegSistema) VALUES ('USA', 'UNIDADE DE SUPORTE AVANÇADO', 1, 1)
INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, RegSistema) VALUES ('HEL', 'HELICÓPTERO', 1, 1)
INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, RegSistema) VALUES ('MOT', 'MOTOLÂNCIA', 1, 1)
INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, RegSistema) VALUES ('LAN', 'AMBULANCHA', 1, 1)
INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, RegSistema) VALUES ('AVI', 'AEROMÉDICO (AVIÃO)', 1, 1)
INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, RegSistema) VALUES ('VIR', 'VEÍCULO DE INTERVENÇÃO RÁPIDA', 1, 1)
INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, RegSistema) VALUES ('VTI', 'VEÍCULO DE TRANSPORTE INTER-HOSPITALAR', 1, 1)
INSERT INTO VeiculosTP (VeiculoTP, VeiculoDS, RegAtivo, RegSistema) VALUES ('VIT', 'VEÍCULO DE TRANSPORTE INTER-HOSPITALAR (VIT)', 1, 1)
GO

INSERT INTO TBS_Situacao_Veiculo (SituacaoCOD, SituacaoDS, RegistroST) VALUES ('L', 'LIVRE', 1)
INSERT INTO TBS_Situacao_Veiculo (SituacaoCOD, SituacaoDS, RegistroST) VALUES ('P', 'PÁTIO', 1)
INSERT INTO TBS_Situacao_Veiculo (SituacaoCOD, SituacaoDS, RegistroST) VALUES ('O', 'OCUPADO', 1)
INSERT INTO TBS_Situacao_Veiculo (SituacaoCOD, SituacaoDS, RegistroST) VALUES ('-', 'RESERVADO', 1)
GO

INSERT INTO TBS_Situacao_Condicao (SituacaoAtualCOD, SituacaoPossivelCOD) VALUES ('L', 'P')
INSERT INTO TBS_Situacao_Condicao (SituacaoAtualCOD, SituacaoPossivelCOD) VALUES ('P', 'L')
INSERT INTO TBS_Situacao_Condicao (SituacaoAtualCOD, SituacaoPossivelCOD) VALUES ('O', 'L')
INSERT INTO TBS_Situacao_Condicao (SituacaoAtualCOD, SituacaoPossivelCOD) VALUES ('O', 'P')
GO

INSERT INTO TBS_Sexo (SexoCOD, SexoDS, RegAtivo) VALUES ('M', 'MASCULINO', 1)
INSERT INTO TBS_Sexo (SexoCOD, SexoDS, RegAtivo) VALUES ('F', 'FEMININO', 1)
GO

-- States (IBGE codes); Web.config's EstadoID is 35 (SP).
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (11, 'RO')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (12, 'AC')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (13, 'AM')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (14, 'RR')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (15, 'PA')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (16, 'AP')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (17, 'TO')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (21, 'MA')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (22, 'PI')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (23, 'CE')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (24, 'RN')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (25, 'PB')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (26, 'PE')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (27, 'AL')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (28, 'SE')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (29, 'BA')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (31, 'MG')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (32, 'ES')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (33, 'RJ')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (35, 'SP')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (41, 'PR')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (42, 'SC')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (43, 'RS')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (50, 'MS')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (51, 'MT')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (52, 'GO')
INSERT INTO TB_UF (co_uf_ibge, sg_uf) VALUES (53, 'DF')
GO

-- Municipalities of SP; Web.config's MunicipioID is 3550308 (SÃO PAULO).
INSERT INTO TBS_Municipios_IBGE (Cod_Municipio, Municipio, UF, RegAtivo) VALUES (3550308, 'SÃO PAULO', 35, 1)
INSERT INTO TBS_Municipios_IBGE (Cod_Municipio, Municipio, UF, RegAtivo) VALUES (3509502, 'CAMPINAS', 35, 1)
INSERT INTO TBS_Municipios_IBGE (Cod_Municipio, Municipio, UF, RegAtivo) VALUES (3518800, 'GUARULHOS', 35, 1)
INSERT INTO TBS_Municipios_IBGE (Cod_Municipio, Municipio, UF, RegAtivo) VALUES (3534401, 'OSASCO', 35, 1)
INSERT INTO TBS_Municipios_IBGE (Cod_Municipio, Municipio, UF, RegAtivo) VALUES (3547809, 'SANTO ANDRÉ', 35, 1)
INSERT INTO TBS_Municipios_IBGE (Cod_Municipio, Municipio, UF, RegAtivo) VALUES (3548708, 'SÃO BERNARDO DO CAMPO', 35, 1)
INSERT INTO TBS_Municipios_IBGE (Cod_Municipio, Municipio, UF, RegAtivo) VALUES (3548500, 'SANTOS', 35, 1)
GO

-- One street-base row, so that Classes/Configura.GetUf lists SP.
INSERT INTO LOGRADOUROS (CEP, LOGRADOURO, BAIRRO, CIDADE, SIGLA_UF) VALUES ('01001000', 'PRAÇA DA SÉ', 'SÉ', 'SÃO PAULO', 'SP')
GO

-- Access profile of the administrator (PERFILCOD is IDENTITY: this first row gets 1).
INSERT INTO CA_Perfil (PERFILNM, RegAtivo, RegSistema) VALUES ('ADMINISTRADOR', 1, 1)   -- 1
GO

-- Profile 1 may use every button nivel_acesso checks on the evaluation page.
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnPesquisa', 'PESQUISA', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnSolicitante', 'PESQUISA', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnVitima', 'PESQUISA', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnAvaliacao', 'PESQUISA', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnConclusao', 'PESQUISA', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnConduta', 'PESQUISA', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnOperacao', 'OPERACAO', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnSolicitante', 'OPERACAO', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnVitima', 'OPERACAO', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnAvaliacao', 'OPERACAO', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnConclusao', 'OPERACAO', 'E')
INSERT INTO CA_PerfilPermissaoPadrao (PerfilCOD, AcessoCOD, AcessoModulo, ACESSOTP) VALUES (1, 'btnConduta', 'OPERACAO', 'E')
GO

-- System operators used as queue destinations and markers (91 closed, 93 waiting, 94 queue;
-- 92, 98 reserved; 99 system administrator, ProfisionalTP 'ADM' as
-- Estrutura.AtualizaVariaveisVersao sets it). Inactive, no password: nobody signs in as them.
INSERT INTO OperadoresDados (OperadorID, OperadorNM, OperadorApelido, ProfisionalTP, Senha, Logado, RegistroDT, RegAtivo, PerfilCod, AcessoTP) VALUES (91, 'OCORRÊNCIA ENCERRADA', 'ENCERRADA', NULL, '', 0, NULL, 0, NULL, 0)
INSERT INTO OperadoresDados (OperadorID, OperadorNM, OperadorApelido, ProfisionalTP, Senha, Logado, RegistroDT, RegAtivo, PerfilCod, AcessoTP) VALUES (92, 'SISTEMA', 'SISTEMA', NULL, '', 0, NULL, 0, NULL, 0)
INSERT INTO OperadoresDados (OperadorID, OperadorNM, OperadorApelido, ProfisionalTP, Senha, Logado, RegistroDT, RegAtivo, PerfilCod, AcessoTP) VALUES (93, 'EM ESPERA', 'ESPERA', NULL, '', 0, NULL, 0, NULL, 0)
INSERT INTO OperadoresDados (OperadorID, OperadorNM, OperadorApelido, ProfisionalTP, Senha, Logado, RegistroDT, RegAtivo, PerfilCod, AcessoTP) VALUES (94, 'FILA DE ATENDIMENTO', 'FILA', NULL, '', 0, NULL, 0, NULL, 0)
INSERT INTO OperadoresDados (OperadorID, OperadorNM, OperadorApelido, ProfisionalTP, Senha, Logado, RegistroDT, RegAtivo, PerfilCod, AcessoTP) VALUES (98, 'INTEGRAÇÃO', 'INTEGRACAO', NULL, '', 0, NULL, 0, NULL, 0)
INSERT INTO OperadoresDados (OperadorID, OperadorNM, OperadorApelido, ProfisionalTP, Senha, Logado, RegistroDT, RegAtivo, PerfilCod, AcessoTP) VALUES (99, 'ADMINISTRADOR DO SISTEMA', 'SISADM', 'ADM', '', 0, NULL, 0, NULL, 0)
GO

-- The administrator: sign in as 'admin' with password 'admin'
-- (Senha = COMCRIPTO.clsCripto.fctCriptografa("admin")). ParametrosGerais.OperadorID = 1.
INSERT INTO OperadoresDados (OperadorID, OperadorNM, OperadorApelido, ProfisionalTP, Senha, Logado, RegistroDT, RegAtivo, PerfilCod, AcessoTP)
VALUES (1, 'ADMINISTRADOR', 'admin', 'ADM', 'XG+WPJPVYJSxE36L5X9rzA==', 0, '2024-01-01T00:00:00', 1, 1, 1)
GO
