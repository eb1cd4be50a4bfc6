''' <summary>
''' Queries behind a vehicle control screen: pending vehicle requests, vehicles listed by status
''' letter, the occurrence an occupied vehicle is linked to, and an occurrence's nickname and risk
''' colour. Each method builds a command through Acesso_Dados, binds any key with AdicionaParametro,
''' and returns the DataTable from ExecuteReader. The OcorrenciaID values returned by the two
''' Vinculo queries are the key that controle_Busca_OcoApelido takes.
''' </summary>
Public Class veiculo_controle
    ''' <summary>
    ''' Returns requests whose StatusEnvio is '0' or '4', ordered by CLASSIFICACAO_RISCO.SEQ and
    ''' then by oldest RegistroDt. The inner join drops any occurrence whose RISCOCOD has no risk
    ''' row. A missing municipality only leaves Municipio null.
    ''' </summary>
    Public Shared Function controle_Solicitacoes() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "SELECT Ocorrencia.OcorrenciaID, Ocorrencia.TelefoneDDD, " & _
                        "Ocorrencia.MunicipioID, " & _
                        "Ocorrencia.TelefoneNM, " & _
                        "Ocorrencia.OcorrenciaApelido, " & _
                        "FORMEQUIPE_SolicitacaoVeiculo.VeiculoSEQ, " & _
                        "FORMEQUIPE_SolicitacaoVeiculo.SolicitacaoID, " & _
                        "Ocorrencia.RISCOCOD, " & _
                        "CLASSIFICACAO_RISCO.RISCOABREV, " & _
                        "CLASSIFICACAO_RISCO.RISCOCOR, " & _
                        "TBS_Municipios_IBGE.Municipio, " & _
                        "FORMEQUIPE_SolicitacaoVeiculo.StatusEnvio " & _
                        "FROM Ocorrencia (nolock) " & _
                        "INNER JOIN FORMEQUIPE_SolicitacaoVeiculo (nolock) ON Ocorrencia.OcorrenciaID = FORMEQUIPE_SolicitacaoVeiculo.OcorrenciaID " & _
                        "INNER JOIN CLASSIFICACAO_RISCO (nolock) ON Ocorrencia.RISCOCOD = CLASSIFICACAO_RISCO.RISCOCOD " & _
                      "LEFT JOIN TBS_Municipios_IBGE (nolock) on TBS_Municipios_IBGE.COD_MUNICIPIO = OCORRENCIA.MUNICIPIOID " & _
                        "WHERE FORMEQUIPE_SolicitacaoVeiculo.StatusEnvio='0' or FORMEQUIPE_SolicitacaoVeiculo.StatusEnvio='4' " & _
                        "ORDER BY  CLASSIFICACAO_RISCO.SEQ , FORMEQUIPE_SolicitacaoVeiculo.RegistroDt"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Returns status 'L' only. Unlike controle_Patio, there is no RegAtivo filter.
    ''' </summary>
    Public Shared Function controle_Livre() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select * From Veiculos Where Status = 'L' ORDER BY VEICULODS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    Public Shared Function controle_Patio() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select * From Veiculos Where RegAtivo='1' and  Status = 'P' ORDER BY VEICULODS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Returns status 'O', also with no RegAtivo filter.
    ''' </summary>
    Public Shared Function controle_Ocupado() As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select * From Veiculos Where Status = 'O' ORDER BY VEICULODS"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Occurrences linked to the vehicle through crew records whose Status is null, newest
    ''' RegistroDT first, so row 0 is the most recent link.
    ''' </summary>
    Public Shared Function controle_Ocupado_Vinculo_1(ByVal veiculoID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select OcorrenciaID From FORMEQUIPE_OcorrenciaVeiculoProfissional Where VeiculoID =@veiculoID  AND Status is null order by RegistroDT DESC"
        AdicionaParametro(cmd, "@veiculoID", veiculoID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function
    ''' <summary>
    ''' Performs the same lookup on FORMEQUIPE_TMP_OcorrenciaVeiculoProfissional, keeping rows whose
    ''' RegistroDT is null.
    ''' </summary>
    Public Shared Function controle_Ocupado_Vinculo_2(ByVal veiculoID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select OcorrenciaID From FORMEQUIPE_TMP_OcorrenciaVeiculoProfissional Where VeiculoID =@veiculoID  AND RegistroDT is null order by RegistroDT DESC"
        AdicionaParametro(cmd, "@veiculoID", veiculoID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Returns the occurrence's nickname and risk colour. There is no row if its RISCOCOD has no
    ''' CLASSIFICACAO_RISCO entry.
    ''' </summary>
    Public Shared Function controle_Busca_OcoApelido(ByVal OcorrenciaID As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "Select OcorrenciaApelido, RISCOCOR From Ocorrencia toco (nolock) inner join CLASSIFICACAO_RISCO trisco (nolock) on trisco.RISCOCOD=toco.RISCOCOD Where OcorrenciaID =@ocorrenciaID"
        AdicionaParametro(cmd, "@ocorrenciaID", OcorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Binds a string parameter, sending Nothing as an empty string.
    ''' </summary>
    Private Shared Sub AdicionaParametro(ByVal cmd As System.Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim prm = cmd.CreateParameter
        prm.ParameterName = nome
        prm.Value = If(valor, String.Empty)
        cmd.Parameters.Add(prm)
    End Sub

End Class
