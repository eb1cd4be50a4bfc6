' Wraps the SQL used to admit a patient: lookup lists for the admission form, checks for an open
' attendance, insertion of the pre-registration and attendance rows, patient and neighbourhood
' upkeep, and forwarding an attendance to another area. Each method builds a fresh command from
' acesso_dados_crsamu, sets its text, binds values through adiciona_parametro and runs it as a
' reader, scalar or non-query. Several methods send more than one statement in a single command
' text, and those statements share parameters such as @admissao or @idseq. An attendance row is
' identified by IDSEQ, and rows that descend from one another are linked through IDSEQPRINCIPAL.
Imports fb

''' <summary>
''' All members are Shared and keep no state between calls, so the class is used without creating an
''' instance.
''' </summary>
Public Class admissao

#Region "Listas"

    ''' <summary>
    ''' Only active rows (REGISTROST '1') are listed, sorted by description, so they can fill a
    ''' selection list directly.
    ''' </summary>
    Public Shared Function lista_caracteristica_paciente() As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "SELECT  CARACTERISTICACOD, CARACTERISTICADS FROM  OBS_CARACTERISTICA_PACIENTE WHERE REGISTROST='1' ORDER BY CARACTERISTICADS"
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    ''' <summary>
    ''' Lists the clinics enabled for one unit: the unit link table supplies the codes and the
    ''' active flag, and the joined clinic table supplies the description.
    ''' </summary>
    Public Shared Function lista_clinica_atendimento(ByVal unidadeID As String) As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "SELECT     OBS_CLINICAATENDIMENTO.CLINICADS, OBS_CLINICAATENDIMENTO_UNIDADE.CLINICACOD FROM OBS_CLINICAATENDIMENTO_UNIDADE INNER JOIN OBS_CLINICAATENDIMENTO ON OBS_CLINICAATENDIMENTO_UNIDADE.CLINICACOD = OBS_CLINICAATENDIMENTO.CLINICACOD WHERE OBS_CLINICAATENDIMENTO_UNIDADE.UNICODUNID=@unidade AND OBS_CLINICAATENDIMENTO_UNIDADE.REGISTROST='1' ORDER BY CLINICADS"
        adiciona_parametro(dbCmd, "@unidade", unidadeID)
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    Public Shared Function lista_uf() As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "SELECT  UF, COD FROM TBS_UF WHERE REGISTROST='1' ORDER BY UF"
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    ''' <summary>
    ''' The integer is placed inside quotes in the SQL text, so state 35 gives UF = '35' and is
    ''' compared as text.
    ''' </summary>
    Public Shared Function lista_cidade(ByVal estadoID As Integer) As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "SELECT  COD_MUNICIPIO, MUNICIPIO FROM TBS_MUNICIPIOS_IBGE WHERE UF = '" & estadoID & "' AND REGISTROST='1' ORDER BY MUNICIPIO"
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    ''' <summary>
    ''' Unlike the other lists, this one has no active filter or ordering, so every row of TBS_SEXO
    ''' is returned in the order the database gives.
    ''' </summary>
    Public Shared Function lista_sexo() As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "SELECT  SEXOCOD, SEXO FROM TBS_SEXO"
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    ''' <summary>
    ''' Only levels with a code above zero whose level type is R, E, A or V are offered, and the
    ''' description comes from the unit's own level table rather than the shared one.
    ''' </summary>
    Public Shared Function lista_area_encaminhamento(ByVal unidadeID As String) As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "SELECT OBS_NIVEISOBS_UNIDADE.NIVELDS AS NIVELDS, OBS_NIVEISOBS_UNIDADE.NIVELCOD AS NIVELCOD FROM OBS_NIVEISOBS_UNIDADE INNER JOIN OBS_NIVEISOBS ON OBS_NIVEISOBS_UNIDADE.NIVELCOD = OBS_NIVEISOBS.NIVELCOD WHERE UNICODUNID = @unidade AND OBS_NIVEISOBS_UNIDADE.NIVELCOD > 0 AND (OBS_NIVEISOBS.NIVELTP = 'R' OR OBS_NIVEISOBS.NIVELTP = 'E' OR OBS_NIVEISOBS.NIVELTP = 'A' OR OBS_NIVEISOBS.NIVELTP = 'V') "
        adiciona_parametro(dbCmd, "@unidade", unidadeID)
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    Public Shared Function lista_tp_documento() As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "SELECT  COD, SIGLA FROM  TBS_ORGAO_EMISSOR_DOC_IDENTIDADE WHERE REGISTROST='1' ORDER BY SIGLA ASC"
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

#End Region

    ''' <summary>
    ''' Every bound value goes through here, so a Nothing argument is sent as an empty string rather
    ''' than as no value. Parameters are added in call order and matched by name in the SQL.
    ''' </summary>
    Private Shared Sub adiciona_parametro(ByVal dbCmd As Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim parametro As Common.DbParameter = dbCmd.CreateParameter()
        parametro.ParameterName = nome
        parametro.Value = If(valor, "")
        dbCmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' A non-empty result means the CNS already has an attendance with no OBS exit date, that is,
    ''' one still open; an empty table means none is open.
    ''' </summary>
    Public Shared Function verifica_paciente_atendimento(ByVal strCNS As String) As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "SELECT 1 as x, OBS_CADPACIENTES.PACIENTECNS FROM OBS_ATENDIMENTO INNER JOIN OBS_CADPACIENTES ON OBS_ATENDIMENTO.ADMISSAOID = OBS_CADPACIENTES.ADMISSAOID WHERE OBS_CADPACIENTES.PACIENTECNS =@cns AND OBS_ATENDIMENTO.SAIDAOBSDT IS NULL"
        adiciona_parametro(dbCmd, "@cns", strCNS)
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    Public Shared Sub gera_cadastro_atendimento(ByVal strAdmissaoID As String, ByVal strCNS As String, ByVal strNomePaciente As String, ByVal strCaracteristica As String, ByVal strSexo As String, ByVal strCaraterInternacao As String, strDataSolicitacao As String, strDataEntradaPS As String, strUnidade As String, ByVal strClinicaAtendimento As String, ByVal strOperadorID As String, ByVal strCBOS As String)
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = " insert into OBS_PRE_CADASTRO (ADMISSAOID, PACIENTECNS, PACIENTENOME, CARACTERISTICACOD, SEXO) VALUES (@admissao,@cns,@nome,@caracteristica, @sexo)"
        ' @entradaps fills both ENTRADAPSDT and ENTRADAOBSDT, so the first OBS entry time is the
        ' same as the PS entry time.
        dbCmd.CommandText = dbCmd.CommandText + " insert into OBS_ATENDIMENTO (ADMISSAOID, OBSTP, CARATER_INTERNACAOID,SOLICITACAODT, ENTRADAPSDT, ENTRADAOBSDT, UNICODUNID, CLASSIFICACAOATENDIMENTOCOD, CLINICACOD, PROF_RESPONSAVEL, PROF_RESPONSAVEL_CBOS, ATENDPROFMEDICO,ATENDIMENTOTP) VALUES (@admissao,'0',@carater, @solicitacao, @entradaps, @entradaps, @unidade, " & 99 & ", @clinica, @operador, @cbos, 'N','URG')"
        adiciona_parametro(dbCmd, "@admissao", strAdmissaoID)
        adiciona_parametro(dbCmd, "@cns", strCNS)
        adiciona_parametro(dbCmd, "@nome", strNomePaciente)
        adiciona_parametro(dbCmd, "@caracteristica", strCaracteristica)
        adiciona_parametro(dbCmd, "@sexo", strSexo)
        adiciona_parametro(dbCmd, "@carater", strCaraterInternacao)
        adiciona_parametro(dbCmd, "@unidade", strUnidade)
        adiciona_parametro(dbCmd, "@clinica", strClinicaAtendimento)
        adiciona_parametro(dbCmd, "@solicitacao", strDataSolicitacao)
        adiciona_parametro(dbCmd, "@entradaps", strDataEntradaPS)
        adiciona_parametro(dbCmd, "@operador", strOperadorID)
        adiciona_parametro(dbCmd, "@cbos", strCBOS)
        acesso_dados_crsamu.ExecuteNoneQuery(dbCmd)
    End Sub

    ''' <summary>
    ''' All rows whose PACIENTECNS matches are updated. The state and neighbourhood code are
    ''' integers placed into the text, with the state quoted (for example '35') and the
    ''' neighbourhood code left bare.
    ''' </summary>
    Public Shared Sub atualiza_info_paciente(ByVal strNomePaciente As String, ByVal strNomeMae As String, ByVal strDtNascto As String, ByVal estadoID As Integer, ByVal strMunicipioID As String, ByVal strLOGRADOURO As String, ByVal strNUMERO As String, ByVal bairroCOD As Integer, ByVal strBairro As String, ByVal strCEP As String, ByVal strTELEFONE_DDD As String, ByVal strTELEFONE As String, ByVal strsexoCOD As String, ByVal strDOCUMENTOTP As String, ByVal strDOCUMENTONUM As String, ByVal strCNS As String, ByVal strDOCUMENTOTP1 As String, ByVal strDOCUMENTONUM1 As String, ByVal strTELEFONE_DDD1 As String, ByVal strTELEFONE1 As String, ByVal strEmail As String)
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = " UPDATE OBS_PACIENTES SET PACIENTENOME=@nome, PACIENTENOME_MAE=@mae, DTNASCTO = @dtnascto, UF='" & estadoID & "', MUNICIPIOID=@municipio, LOGRADOURO=@logradouro, NUMERO=@numero, COD_BAIRRO=" & bairroCOD & ", BAIRRO=@bairro, CEP=@cep, TELEFONE_DDD = @ddd, TELEFONE = @telefone, SEXO = @sexo, DOCUMENTOTP = @documentotp, DOCUMENTONM=@documento, DOCUMENTOTP1 = @documentotp1, DOCUMENTONM1=@documento1, TELEFONE_DDD1 = @ddd1, TELEFONE1 = @telefone1, email = @email  WHERE PACIENTECNS=@cns"
        adiciona_parametro(dbCmd, "@nome", strNomePaciente)
        adiciona_parametro(dbCmd, "@mae", strNomeMae)
        adiciona_parametro(dbCmd, "@dtnascto", strDtNascto)
        adiciona_parametro(dbCmd, "@documentotp", strDOCUMENTOTP)
        adiciona_parametro(dbCmd, "@documentotp1", strDOCUMENTOTP1)
        adiciona_parametro(dbCmd, "@municipio", strMunicipioID)
        adiciona_parametro(dbCmd, "@logradouro", strLOGRADOURO)
        adiciona_parametro(dbCmd, "@numero", strNUMERO)
        adiciona_parametro(dbCmd, "@bairro", strBairro)
        adiciona_parametro(dbCmd, "@cep", strCEP)
        adiciona_parametro(dbCmd, "@ddd", strTELEFONE_DDD)
        adiciona_parametro(dbCmd, "@telefone", strTELEFONE)
        adiciona_parametro(dbCmd, "@sexo", strsexoCOD)
        adiciona_parametro(dbCmd, "@documento", strDOCUMENTONUM)
        adiciona_parametro(dbCmd, "@documento1", strDOCUMENTONUM1)
        adiciona_parametro(dbCmd, "@ddd1", strTELEFONE_DDD1)
        adiciona_parametro(dbCmd, "@telefone1", strTELEFONE1)
        adiciona_parametro(dbCmd, "@email", strEmail)
        adiciona_parametro(dbCmd, "@cns", strCNS)
        acesso_dados_crsamu.ExecuteNoneQuery(dbCmd)
    End Sub

    ''' <summary>
    ''' Creates the patient row with only the CNS, name, state and municipality;
    ''' atualiza_info_paciente sets the other columns on the row with the same CNS.
    ''' </summary>
    Public Shared Sub insere_info_paciente(ByVal strNomePaciente As String, ByVal strNomeMae As String, ByVal strDtNascto As String, ByVal estadoID As Integer, ByVal strMunicipioID As String, ByVal strLOGRADOURO As String, ByVal strNUMERO As String, ByVal bairroCOD As Integer, ByVal strBairro As String, ByVal strCEP As String, ByVal strTELEFONE_DDD As String, ByVal strTELEFONE As String, ByVal strsexoCOD As String, ByVal strDOCUMENTOTP As String, ByVal strDOCUMENTONUM As String, ByVal strCNS As String, ByVal strDOCUMENTOTP1 As String, ByVal strDOCUMENTONUM1 As String, ByVal strTELEFONE_DDD1 As String, ByVal strTELEFONE1 As String, ByVal strEmail As String)
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = " insert into OBS_PACIENTES (PACIENTECNS, PACIENTENOME, UF, MUNICIPIOID) VALUES (@cns,@nome,'" & estadoID & "', @municipio)"
        adiciona_parametro(dbCmd, "@cns", strCNS)
        adiciona_parametro(dbCmd, "@nome", strNomePaciente)
        adiciona_parametro(dbCmd, "@municipio", strMunicipioID)
        acesso_dados_crsamu.ExecuteNoneQuery(dbCmd)
    End Sub

    Public Shared Sub encaminha_area_destino(ocorrenciaID As String, ByVal strIDSEQ As String, ByVal stroperadorID As String, ByVal strCBOS As String, ByVal strDTHR As String, ByVal strAdmissaoID As String, ByVal strArea As String, ByVal strDataSolicitacao As String, strDataEntradaPS As String, strUnidade As String, ByVal strClinicaAtendimento As String)
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = " insert into OBS_ATENDIMENTOSAIDA (IDSEQ, SAIDATP, OBSTP, PROFISSIONALCNS,ProfissionalCNS_CBOS, SAIDADTHR) VALUES (@idseq,'INTERNO',0,@operador,@cbos,@dthr)"
        dbCmd.CommandText = dbCmd.CommandText + " UPDATE OBS_ATENDIMENTO SET SAIDAOBSDT = @dthr, ATENDCONCLUIDO='0' WHERE IDSEQ = @idseq"
        ' The new row's OBS entry time is the exit time @dthr, so the forwarded stay starts when
        ' the previous one ends. Its empty SAIDAOBSDT keeps the admission visible to
        ' verifica_paciente_atendimento.
        dbCmd.CommandText = dbCmd.CommandText + " insert into OBS_ATENDIMENTO (IDSEQPRINCIPAL, IDATENDIMENTO, ADMISSAOID, OBSTP, SOLICITACAODT, ENTRADAPSDT, ENTRADAOBSDT, UNICODUNID, CLASSIFICACAOATENDIMENTOCOD, CLINICACOD, PROF_RESPONSAVEL,PROF_RESPONSAVEL_CBOS,  ATENDPROFMEDICO,ATENDIMENTOTP) VALUES (@idseq,NULL, @admissao,@area,@solicitacao, @entradaps, @dthr, @unidade, 99, @clinica, @operador, @cbos, 'N','URG')"
        dbCmd.CommandText = dbCmd.CommandText + " insert into INT_CRSAMU (ADMISSAOID, OCORRENCIA_CRSAMU_ID) VALUES (@admissao,@ocorrencia)"
        adiciona_parametro(dbCmd, "@area", strArea)
        adiciona_parametro(dbCmd, "@unidade", strUnidade)
        adiciona_parametro(dbCmd, "@clinica", strClinicaAtendimento)
        adiciona_parametro(dbCmd, "@ocorrencia", ocorrenciaID)
        adiciona_parametro(dbCmd, "@idseq", strIDSEQ)
        adiciona_parametro(dbCmd, "@operador", stroperadorID)
        adiciona_parametro(dbCmd, "@cbos", strCBOS)
        adiciona_parametro(dbCmd, "@dthr", strDTHR)
        adiciona_parametro(dbCmd, "@admissao", strAdmissaoID)
        adiciona_parametro(dbCmd, "@solicitacao", strDataSolicitacao)
        adiciona_parametro(dbCmd, "@entradaps", strDataEntradaPS)
        acesso_dados_crsamu.ExecuteNoneQuery(dbCmd)
    End Sub

    ''' <summary>
    ''' An admission can have several attendance rows once encaminha_area_destino has run, so the
    ''' table can hold more than one IDSEQ.
    ''' </summary>
    Public Shared Function busca_idseq(ByVal strAdmissaoID As String) As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "SELECT IDSEQ FROM OBS_ATENDIMENTO WHERE ADMISSAOID=@admissao"
        adiciona_parametro(dbCmd, "@admissao", strAdmissaoID)
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    ''' <summary>
    ''' Makes a row its own parent. encaminha_area_destino instead points a child row at its
    ''' parent's IDSEQ. The result is the count from ExecuteNoneQuery.
    ''' </summary>
    Public Shared Function atualiza_idseq_principal(ByVal strIDSEQ As String)
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "UPDATE OBS_ATENDIMENTO SET IDSEQPRINCIPAL =@idseq where idseq =@idseq"
        adiciona_parametro(dbCmd, "@idseq", strIDSEQ)
        Return acesso_dados_crsamu.ExecuteNoneQuery(dbCmd)
    End Function

    ''' <summary>
    ''' Matches the municipality name exactly within the given state code and returns its code, or
    ''' an empty result if nothing matches.
    ''' </summary>
    Public Shared Function pesquisa_municipio(ByVal strmunicipio As String, ByVal strUF As String)
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "select TBS_Municipios_IBGE.cod_municipio  from TBS_Municipios_IBGE inner join TBS_UF on TBS_Municipios_IBGE.uf = TBS_UF.cod where municipio=@municipio and TBS_UF.cod = @uf"
        adiciona_parametro(dbCmd, "@municipio", strmunicipio)
        adiciona_parametro(dbCmd, "@uf", strUF)
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    Public Shared Function pesquisa_bairro(ByVal strbairro As String, ByVal strUF As String, ByVal strmunicipioCOD As String) As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        ' The state is taken from the first two characters of the municipality code, so
        ' municipality 1234567 joins state 12. The name, state and municipality must all match.
        dbCmd.CommandText = "select cod_bairro  from tb_bairro inner join dbo.TBS_Municipios_IBGE on TBS_Municipios_IBGE.cod_municipio=tb_bairro.cod_municipio_ibge  inner join dbo.TBS_UF on TBS_UF.cod=left(TBS_Municipios_IBGE.cod_municipio,2)  where nm_bairro =@bairro and TBS_UF.cod =@uf and TBS_Municipios_IBGE.cod_municipio=@municipio"
        adiciona_parametro(dbCmd, "@bairro", strbairro)
        adiciona_parametro(dbCmd, "@uf", strUF)
        adiciona_parametro(dbCmd, "@municipio", strmunicipioCOD)
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function


    ''' <summary>
    ''' The insert and SELECT SCOPE_IDENTITY() run in one batch, so the scalar is the identity
    ''' created by this insert. It is converted to Integer on return. The row is stamped with the
    ''' server time and marked active.
    ''' </summary>
    Public Shared Function insere_bairro(ByVal strbairro As String, ByVal strUF As String, ByVal strmunicipioCOD As String, operadorID As String) As Integer
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "insert into tb_bairro (COD_MUNICIPIO_IBGE,NM_BAIRRO,DTHR,COD_PROFISSIONAL,ST_REGISTRO_ATIVO) values (@municipio,@bairro,getdate() ,@operador,1) SELECT SCOPE_IDENTITY()"
        adiciona_parametro(dbCmd, "@municipio", strmunicipioCOD)
        adiciona_parametro(dbCmd, "@bairro", strbairro)
        adiciona_parametro(dbCmd, "@operador", operadorID)
        Return acesso_dados_crsamu.ExecuteScalar(dbCmd)
    End Function

    ''' <summary>
    ''' Returns a row only when both the name and the CNS match the same patient exactly, so an
    ''' empty table means the pair does not match.
    ''' </summary>
    Public Shared Function pesquisa_valida_pesquisa_paciente(ByVal strCNS As String, ByVal strNomePaciente As String) As DataTable
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = "select pacienteCNS from obs_pacientes where pacienteNome = @nome and pacienteCNS =@cns"
        adiciona_parametro(dbCmd, "@nome", strNomePaciente)
        adiciona_parametro(dbCmd, "@cns", strCNS)
        Return acesso_dados_crsamu.ExecuteReader(dbCmd)
    End Function

    Public Shared Sub insere_acompanhante(ByVal strAdmissaoID As String, ByVal strnomeAC As String, ByVal strDOCUMENTOTPAC As String, ByVal strDOCUMENTONUMAC As String, ByVal strTELEFONE_DDDAC As String, ByVal strTELEFONEAC As String)
        Dim dbCmd As Common.DbCommand = acesso_dados_crsamu.CreateCommand()
        dbCmd.CommandText = " INSERT INTO OBS_ACOMPANHANTE (ADMISSAOID,ACOMPANHANTENM,DOCUMENTOTP,DOCUMENTONM,TELEFONEDDD,TELEFONE) VALUES(@admissao,@nome, @documentotp,  @documento,@ddd, @telefone)"
        adiciona_parametro(dbCmd, "@admissao", strAdmissaoID)
        adiciona_parametro(dbCmd, "@nome", strnomeAC)
        adiciona_parametro(dbCmd, "@documentotp", strDOCUMENTOTPAC)
        adiciona_parametro(dbCmd, "@documento", strDOCUMENTONUMAC)
        ' The area code is stored with a leading space, so "11" is saved as " 11".
        adiciona_parametro(dbCmd, "@ddd", " " & strTELEFONE_DDDAC)
        adiciona_parametro(dbCmd, "@telefone", strTELEFONEAC)
        acesso_dados_crsamu.ExecuteNoneQuery(dbCmd)
    End Sub

End Class
