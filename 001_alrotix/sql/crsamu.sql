-- =====================================================================================
-- crsamu.sql: database crsamu (connection string SQLConnectionString_crsamu), in SQL
-- Server's dialect (T-SQL). Admission/observation database that admissao.vb writes to when a
-- dispatch occurrence is admitted at a unit (OBS_* tables, its own UF, municipality, sex,
-- document issuer and district tables, and INT_CRSAMU linking an admission to the
-- occurrence).
--
-- Run it while connected to the database crsamu; batches are separated by GO lines.
-- Columns are those admissao.vb uses. Codes of states and municipalities are text in this
-- database: admissao.vb quotes them and compares TBS_UF.COD with LEFT(COD_MUNICIPIO, 2).
-- Flags (REGISTROST, ST_REGISTRO_ATIVO) are int; no foreign keys, no indexes besides
-- primary keys, no triggers.
-- =====================================================================================

CREATE TABLE [dbo].[OBS_CARACTERISTICA_PACIENTE] (
    [CARACTERISTICACOD] int NOT NULL,
    [CARACTERISTICADS] nvarchar(100) NULL,
    [REGISTROST] int NULL,
    CONSTRAINT [PK_OBS_CARACTERISTICA_PACIENTE] PRIMARY KEY ([CARACTERISTICACOD])
)
GO

CREATE TABLE [dbo].[OBS_CLINICAATENDIMENTO] (
    [CLINICACOD] int NOT NULL,
    [CLINICADS] nvarchar(100) NULL,
    CONSTRAINT [PK_OBS_CLINICAATENDIMENTO] PRIMARY KEY ([CLINICACOD])
)
GO

CREATE TABLE [dbo].[OBS_CLINICAATENDIMENTO_UNIDADE] (
    [CLINICACOD] int NOT NULL,
    [UNICODUNID] int NOT NULL,
    [REGISTROST] int NULL,
    CONSTRAINT [PK_OBS_CLINICAATENDIMENTO_UNIDADE] PRIMARY KEY ([CLINICACOD], [UNICODUNID])
)
GO

-- NIVELTP: 'R', 'E', 'A', 'V' are the levels admissao.vb lists.
CREATE TABLE [dbo].[OBS_NIVEISOBS] (
    [NIVELCOD] int NOT NULL,
    [NIVELTP] char(1) NULL,
    CONSTRAINT [PK_OBS_NIVEISOBS] PRIMARY KEY ([NIVELCOD])
)
GO

CREATE TABLE [dbo].[OBS_NIVEISOBS_UNIDADE] (
    [NIVELCOD] int NOT NULL,
    [UNICODUNID] int NOT NULL,
    [NIVELDS] nvarchar(100) NULL,
    CONSTRAINT [PK_OBS_NIVEISOBS_UNIDADE] PRIMARY KEY ([NIVELCOD], [UNICODUNID])
)
GO

-- One row per admission stay; IDSEQPRINCIPAL points at the first stay of the admission.
-- ADMISSAOID is AdmissaoID.vb's id (yy + day of year + 400 + 4-digit sequence + check digit).
CREATE TABLE [dbo].[OBS_ATENDIMENTO] (
    [IDSEQ] int IDENTITY(1,1) NOT NULL,
    [IDSEQPRINCIPAL] int NULL,
    [IDATENDIMENTO] int NULL,
    [ADMISSAOID] nvarchar(20) NULL,
    [OBSTP] int NULL,
    [CARATER_INTERNACAOID] int NULL,
    [SOLICITACAODT] datetime NULL,
    [ENTRADAPSDT] datetime NULL,
    [ENTRADAOBSDT] datetime NULL,
    [SAIDAOBSDT] datetime NULL,
    [UNICODUNID] int NULL,
    [CLASSIFICACAOATENDIMENTOCOD] int NULL,
    [CLINICACOD] int NULL,
    [PROF_RESPONSAVEL] nvarchar(15) NULL,
    [PROF_RESPONSAVEL_CBOS] nvarchar(6) NULL,
    [ATENDPROFMEDICO] char(1) NULL,
    [ATENDIMENTOTP] nvarchar(3) NULL,
    [ATENDCONCLUIDO] char(1) NULL,
    CONSTRAINT [PK_OBS_ATENDIMENTO] PRIMARY KEY ([IDSEQ])
)
GO

CREATE TABLE [dbo].[OBS_ATENDIMENTOSAIDA] (
    [IDSEQ] int NOT NULL,
    [SAIDATP] nvarchar(20) NULL,
    [OBSTP] int NULL,
    [PROFISSIONALCNS] nvarchar(15) NULL,
    [ProfissionalCNS_CBOS] nvarchar(6) NULL,
    [SAIDADTHR] datetime NULL
)
GO

CREATE TABLE [dbo].[OBS_CADPACIENTES] (
    [ADMISSAOID] nvarchar(20) NOT NULL,
    [PACIENTECNS] nvarchar(15) NULL,
    CONSTRAINT [PK_OBS_CADPACIENTES] PRIMARY KEY ([ADMISSAOID])
)
GO

CREATE TABLE [dbo].[OBS_PRE_CADASTRO] (
    [ADMISSAOID] nvarchar(20) NOT NULL,
    [PACIENTECNS] nvarchar(15) NULL,
    [PACIENTENOME] nvarchar(100) NULL,
    [CARACTERISTICACOD] int NULL,
    [SEXO] char(1) NULL,
    CONSTRAINT [PK_OBS_PRE_CADASTRO] PRIMARY KEY ([ADMISSAOID])
)
GO

-- PACIENTECNS (15 digits) is supplied by the code; DOCUMENTOTP/DOCUMENTOTP1 are
-- TBS_ORGAO_EMISSOR_DOC_IDENTIDADE codes.
CREATE TABLE [dbo].[OBS_PACIENTES] (
    [PACIENTECNS] nvarchar(15) NOT NULL,
    [PACIENTENOME] nvarchar(100) NULL,
    [PACIENTENOME_MAE] nvarchar(100) NULL,
    [DTNASCTO] datetime NULL,
    [UF] nvarchar(2) NULL,
    [MUNICIPIOID] nvarchar(7) NULL,
    [LOGRADOURO] nvarchar(150) NULL,
    [NUMERO] nvarchar(20) NULL,
    [COD_BAIRRO] int NULL,
    [BAIRRO] nvarchar(100) NULL,
    [CEP] nvarchar(10) NULL,
    [TELEFONE_DDD] nvarchar(5) NULL,
    [TELEFONE] nvarchar(20) NULL,
    [SEXO] char(1) NULL,
    [DOCUMENTOTP] int NULL,
    [DOCUMENTONM] nvarchar(30) NULL,
    [DOCUMENTOTP1] int NULL,
    [DOCUMENTONM1] nvarchar(30) NULL,
    [TELEFONE_DDD1] nvarchar(5) NULL,
    [TELEFONE1] nvarchar(20) NULL,
    [email] nvarchar(100) NULL,
    CONSTRAINT [PK_OBS_PACIENTES] PRIMARY KEY ([PACIENTECNS])
)
GO

-- TELEFONEDDD arrives with a leading space (admissao.vb), hence 6 characters.
CREATE TABLE [dbo].[OBS_ACOMPANHANTE] (
    [ADMISSAOID] nvarchar(20) NOT NULL,
    [ACOMPANHANTENM] nvarchar(100) NULL,
    [DOCUMENTOTP] int NULL,
    [DOCUMENTONM] nvarchar(30) NULL,
    [TELEFONEDDD] nvarchar(6) NULL,
    [TELEFONE] nvarchar(20) NULL
)
GO

-- Links an admission to the dispatch occurrence (bigint, yyMMdd + 4 digits) of the main
-- database.
CREATE TABLE [dbo].[INT_CRSAMU] (
    [ADMISSAOID] nvarchar(20) NOT NULL,
    [OCORRENCIA_CRSAMU_ID] bigint NOT NULL
)
GO

-- COD: 2-digit IBGE state code; UF: state abbreviation.
CREATE TABLE [dbo].[TBS_UF] (
    [COD] nvarchar(2) NOT NULL,
    [UF] nvarchar(2) NULL,
    [REGISTROST] int NULL,
    CONSTRAINT [PK_TBS_UF] PRIMARY KEY ([COD])
)
GO

-- COD_MUNICIPIO: 7-digit IBGE code; UF: TBS_UF.COD.
CREATE TABLE [dbo].[TBS_MUNICIPIOS_IBGE] (
    [COD_MUNICIPIO] nvarchar(7) NOT NULL,
    [MUNICIPIO] nvarchar(100) NULL,
    [UF] nvarchar(2) NULL,
    [REGISTROST] int NULL,
    CONSTRAINT [PK_TBS_MUNICIPIOS_IBGE] PRIMARY KEY ([COD_MUNICIPIO])
)
GO

CREATE TABLE [dbo].[TBS_SEXO] (
    [SEXOCOD] char(1) NOT NULL,
    [SEXO] nvarchar(50) NULL,
    CONSTRAINT [PK_TBS_SEXO] PRIMARY KEY ([SEXOCOD])
)
GO

CREATE TABLE [dbo].[TBS_ORGAO_EMISSOR_DOC_IDENTIDADE] (
    [COD] int NOT NULL,
    [SIGLA] nvarchar(20) NULL,
    [REGISTROST] int NULL,
    CONSTRAINT [PK_TBS_ORGAO_EMISSOR_DOC_IDENTIDADE] PRIMARY KEY ([COD])
)
GO

-- Districts; cod_bairro is read back with SCOPE_IDENTITY() after the insert.
CREATE TABLE [dbo].[tb_bairro] (
    [cod_bairro] int IDENTITY(1,1) NOT NULL,
    [COD_MUNICIPIO_IBGE] nvarchar(7) NULL,
    [NM_BAIRRO] nvarchar(100) NULL,
    [DTHR] datetime NULL,
    [COD_PROFISSIONAL] int NULL,
    [ST_REGISTRO_ATIVO] int NULL,
    CONSTRAINT [PK_tb_bairro] PRIMARY KEY ([cod_bairro])
)
GO

-- Reference rows: the state and municipalities the main database names, and the sexes.
INSERT INTO TBS_UF (COD, UF, REGISTROST) VALUES ('35', 'SP', 1)
GO

INSERT INTO TBS_MUNICIPIOS_IBGE (COD_MUNICIPIO, MUNICIPIO, UF, REGISTROST) VALUES ('3550308', 'SÃO PAULO', '35', 1)
INSERT INTO TBS_MUNICIPIOS_IBGE (COD_MUNICIPIO, MUNICIPIO, UF, REGISTROST) VALUES ('3509502', 'CAMPINAS', '35', 1)
INSERT INTO TBS_MUNICIPIOS_IBGE (COD_MUNICIPIO, MUNICIPIO, UF, REGISTROST) VALUES ('3518800', 'GUARULHOS', '35', 1)
INSERT INTO TBS_MUNICIPIOS_IBGE (COD_MUNICIPIO, MUNICIPIO, UF, REGISTROST) VALUES ('3534401', 'OSASCO', '35', 1)
INSERT INTO TBS_MUNICIPIOS_IBGE (COD_MUNICIPIO, MUNICIPIO, UF, REGISTROST) VALUES ('3547809', 'SANTO ANDRÉ', '35', 1)
INSERT INTO TBS_MUNICIPIOS_IBGE (COD_MUNICIPIO, MUNICIPIO, UF, REGISTROST) VALUES ('3548708', 'SÃO BERNARDO DO CAMPO', '35', 1)
INSERT INTO TBS_MUNICIPIOS_IBGE (COD_MUNICIPIO, MUNICIPIO, UF, REGISTROST) VALUES ('3548500', 'SANTOS', '35', 1)
GO

INSERT INTO TBS_SEXO (SEXOCOD, SEXO) VALUES ('M', 'MASCULINO')
INSERT INTO TBS_SEXO (SEXOCOD, SEXO) VALUES ('F', 'FEMININO')
GO
