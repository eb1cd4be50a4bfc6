''' <summary>
''' Supplies the rows for selection lists and lookups. Each function builds one SELECT, hands it to
''' Acesso_Dados.ExecuteReader and returns the result as a DataTable. Many lists filter on a flag
''' column using the caller's raw RegAtivo text, which goes unchanged inside an IN (...) clause. Ids
''' and phone numbers go through AdicionaParametro as named parameters. Tables read with the
''' (nolock) hint can return rows from transactions that have not been committed yet.
''' </summary>
Public Class listas_selecao
    Public Shared Function lista_tipo(RegAtivo As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' RegAtivo must already be a comma-separated list of SQL literals with their quotes, such
        ' as '1' or '1','0'. An empty string leaves IN (), which the server rejects as a syntax
        ' error.
        cmd.CommandText = "SELECT TipoID, TipoDS FROM Tipo (nolock) Where RegAtivo in (" & RegAtivo & ") order by TipoDS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_RelVisitVitima(RegAtivo As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select RelVisitanteVitimaDS,RelVisitanteVitimaID From RelVisitanteVitima (nolock) Where RegAtivo in (" & RegAtivo & ") ORDER BY RelVisitanteVitimaDS ASC"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_TipoLogradouro(RegAtivo As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select Logradouro,Cod From TBS_TP_Logradouro (nolock) Where RegAtivo in (" & RegAtivo & ") order by Logradouro"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_OrigemOcorrencia(RegAtivo As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select UPPER(OrigemOcoDS) as  OrigemOcoDS,OrigemOcoNumero From OrigemOco (nolock) Where RegAtivo in (" & RegAtivo & ") order by OrigemOcoDS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_TipoLigacao(RegAtivo As String, RegSistema As Boolean) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' True keeps only rows matching RegAtivo that are not marked RegSistema = '1'. False
        ' ignores RegAtivo and returns every call type.
        If RegSistema Then
            cmd.CommandText = "Select LigacaoTPDS,LigacaoTPID From LigacaoTP (nolock) Where RegSistema <> '1' and RegAtivo in (" & RegAtivo & ") ORDER BY LigacaoTPDS ASC"
        Else
            cmd.CommandText = "Select LigacaoTPDS,LigacaoTPID From LigacaoTP (nolock) ORDER BY LigacaoTPDS ASC"
        End If
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_Emocional(RegAtivo As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select EmocionalDS,emocionalID From Emocional (nolock) Where RegAtivo in (" & RegAtivo & ") ORDER BY EmocionalDS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_Municipios(RegAtivo As String, EstadoID As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' Only the state goes in as a parameter, compared with the UF column. RegAtivo is still
        ' placed into the text as it is.
        cmd.CommandText = "Select Municipio,Cod_Municipio from TBS_Municipios_IBGE (nolock) Where UF = @EstadoID and RegAtivo in (" & RegAtivo & ") order by Municipio"
        AdicionaParametro(cmd, "@EstadoID", EstadoID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_Bairro(RegAtivo As String, MunicipioID As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select Cod_Bairro, BairroDS From TB_BAIRRO (nolock) WHERE COD_MUNICIPIO = @MunicipioID and RegAtivo in (" & RegAtivo & ") ORDER BY BairroDS ASC"
        AdicionaParametro(cmd, "@MunicipioID", MunicipioID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_Operador_OnLine(OperadorID As Integer) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' Leaves out the caller's own id, operator 99, and the RADOPE and TARM profession codes,
        ' so only other logged-in operators remain. The id is an Integer, so the text added is
        ' always a plain number.
        cmd.CommandText = "Select OperadorApelido , Operador_Ramal , OperadorID from OperadoresDados (nolock) Where PROFISIONALTP <>'RADOPE' AND PROFISIONALTP <>'TARM' AND Logado = 1 and OperadorID <> " & OperadorID & " and OperadorID <> 99  order by OperadorApelido"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_Motivo_Ocorrencia(RegAtivo As String, TipoID As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' Returns the reasons for one occurrence type, keyed by its TipoID.
        cmd.CommandText = "Select MotivoDS,MotivoID from Motivo (nolock) Where TipoID = @TipoID and RegAtivo in (" & RegAtivo & ") order by MotivoDS"
        AdicionaParametro(cmd, "@TipoID", TipoID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_ProgramaSaude(TelefoneDDD As String, TelefoneNM As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' Looks up the health programs registered for one phone number, matched on both area code
        ' and number, with the patient name kept for each entry.
        cmd.CommandText = "SELECT ProgramaSaude.ProgramaSaudeDS, TelProgramaSaude.ProgramaSaudeCOD, TelProgramaSaude.PacienteNM FROM ProgramaSaude (nolock) INNER JOIN TelProgramaSaude (nolock) ON ProgramaSaude.ProgramaSaudeCOD = TelProgramaSaude.ProgramaSaudeCOD WHERE TelProgramaSaude.TelProgramaSaudeDDD=@TelefoneDDD AND TelProgramaSaude.TelProgramaSaudeNM=@TelefoneNM"
        AdicionaParametro(cmd, "@TelefoneDDD", TelefoneDDD)
        AdicionaParametro(cmd, "@TelefoneNM", TelefoneNM)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_LigacoesAnteriores(TelefoneDDD As String, TelefoneNM As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' TelSolicitante.Status holds a LigacaoTPID, so each earlier call from the number comes
        ' back with its call-type description, count and registration time. This join does not use
        ' the (nolock) hint.
        cmd.CommandText = "SELECT LigacaoTP.LigacaoTPDS, TelSolicitante.QtdVezes, LigacaoTP.LigacaoTPID, TelSolicitante.RegistroDT  FROM TelSolicitante INNER JOIN LigacaoTP ON TelSolicitante.Status = LigacaoTP.LigacaoTPID WHERE TelSolicitante.TelefoneDDD=@TelefoneDDD AND TelSolicitante.TelefoneNM=@TelefoneNM"
        AdicionaParametro(cmd, "@TelefoneDDD", TelefoneDDD)
        AdicionaParametro(cmd, "@TelefoneNM", TelefoneNM)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Private Shared Sub AdicionaParametro(cmd As Data.Common.DbCommand, nome As String, valor As String)
        Dim p As Data.Common.DbParameter = cmd.CreateParameter()
        p.ParameterName = nome
        ' Nothing becomes an empty string, so the parameter always carries a value and a missing
        ' filter compares the column with ''.
        p.Value = If(valor, String.Empty)
        cmd.Parameters.Add(p)
    End Sub
    Public Shared Function lista_UnidadesDestino() As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' This list and the fixed lists below it take no RegAtivo argument and always keep only
        ' rows whose flag is '1'.
        cmd.CommandText = "Select UnidadeCOD, UnidadeDS From UnidadesDestino where RegAtivo='1' ORDER BY UNIDADEDS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_Intercorrencia() As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select IntercorrenciaID, IntercorrenciaDS From Intercorrencias Where RegAtivo='1' order by IntercorrenciaDS ASC"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_DecisaoTecnica() As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select TransporteID, TransporteDS From TransporteDS Where RegAtivo='1' order by TransporteDS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_Vitima(OcorrenciaID As Int64) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' The Int64 id goes into a quoted literal, so 1234 becomes OcorrenciaID = '1234'. The LEFT
        ' joins keep victims whose IdadeTP or Sexo code has no description row; those description
        ' columns come back null.
        cmd.CommandText = "SELECT " & _
            "Vitimas.VitimaId, " & _
            "Vitimas.VitimaNM, " & _
            "Vitimas.Idade, " & _
            "Vitimas.IdadeTP, " & _
            "Vitimas.Sexo, " & _
            "TBS_Sexo.SexoDS, " & _
            "IdadeTP.IdadeTPDS " & _
            "FROM Vitimas LEFT OUTER JOIN " & _
            "IdadeTP ON Vitimas.IdadeTP = IdadeTP.IdadeTP left join TBS_Sexo (nolock) on vitimas.sexo=TBS_Sexo.SexoCOD " & _
            "Where OcorrenciaID ='" & OcorrenciaID & "' "
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_OrgaoEmissor() As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select Sigla, Cod From TBS_Orgao_Emissor_Doc_Identidade Where RegAtivo='1' ORDER BY Sigla ASC"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_IdadeTP() As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select IdadeTPDS, IdadeTP From IdadeTP Where RegAtivo='1' Order By IdadeTPDS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_ClassifPaciente() As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select ClassifVitimaDS, ClassifVitimaID From ClassifVitima Where RegAtivo='1' ORDER BY ClassifVitimaDS ASC"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_Sexo() As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' There is no ORDER BY, so rows come in whatever order the server returns them.
        cmd.CommandText = "Select SexoCOD, SexoDS from TBS_Sexo (nolock) where RegAtivo = '1'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_VeiculoTP() As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select VeiculoTP, VeiculoDS from VeiculosTP WHERE REGATIVO='1'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_Risco(RegAtivo As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' The flag list is matched against RegistroST instead of RegAtivo. Rows with REGSISTEMA =
        ' '1' are always left out, and no ORDER BY is applied.
        cmd.CommandText = "Select RISCOCOD, RISCODS, RISCOCOR, SEQ From CLASSIFICACAO_RISCO WHERE RegistroST in (" & RegAtivo & ") and REGSISTEMA <> '1'"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_CancelaOco() As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' Returns every cancellation type, with no flag filter and no set order.
        cmd.CommandText = "Select CancelDS, CancelTP From CancelamentoTP"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function lista_RelacionaOcorrencia(str_ocorrenciaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' Lists other occurrences that are still open (no final time), not expired and have a
        ' non-empty caller phone. The inner join drops occurrences with no Solicitante row. An
        ' occurrence with several Solicitante rows appears once for each.
        cmd.CommandText = "SELECT " & _
"Ocorrencia.OcorrenciaFinalDT, " & _
"Ocorrencia.OcorrenciaID, " & _
"Ocorrencia.OcorrenciaApelido, " & _
"Solicitante.TelefoneNM " & _
"FROM Ocorrencia INNER JOIN " & _
"Solicitante ON Ocorrencia.OcorrenciaID = Solicitante.OcorrenciaID " & _
"WHERE Ocorrencia.OcorrenciaFinalDT Is Null AND " & _
"(Ocorrencia.EXPIRADO = 0) AND " & _
"Solicitante.TelefoneNM <>'' " & _
"and Ocorrencia.OcorrenciaID <> @OcorrenciaID"
        ' Only the occurrence being excluded is a parameter; the other conditions are fixed in the
        ' text.
        AdicionaParametro(cmd, "@OcorrenciaID", str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
End Class
