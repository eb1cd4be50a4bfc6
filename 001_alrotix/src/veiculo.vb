''' <summary>
''' Dispatch of a vehicle to an occurrence.
''' </summary>
Public Class veiculo

    ''' <summary>
    ''' Releases one dispatched vehicle (VeiculoID, VeiculoSEQ) from an occurrence: the vehicle is
    ''' free again (Status 'L'), its crew link is closed ('C') and the crew available ('D'), and
    ''' the request is cancelled (StatusEnvio '3') with the reason in CancelTP.
    ''' </summary>
    Public Shared Function cancela_envio_veiculo(ByVal veiculoID As String, ByVal veiculoSEQ As String, ByVal ocorrenciaID As String, ByVal motivo As String) As Integer
        Dim cmd = Acesso_Dados.CreateCommand
        cmd.CommandText = "UPDATE Profissionais SET Status = 'D' WHERE ProfissionalID IN (SELECT ProfissionalID FROM FORMEQUIPE_OcorrenciaVeiculoProfissional WHERE OcorrenciaID = @ocorrenciaID AND VeiculoID = @veiculoID AND VeiculoSEQ = @veiculoSEQ AND Status IS NULL) " & _
                          "UPDATE FORMEQUIPE_OcorrenciaVeiculoProfissional SET Status = 'C' WHERE OcorrenciaID = @ocorrenciaID AND VeiculoID = @veiculoID AND VeiculoSEQ = @veiculoSEQ AND Status IS NULL " & _
                          "UPDATE FORMEQUIPE_SolicitacaoVeiculo SET StatusEnvio = '3', CancelTP = @motivo WHERE OcorrenciaID = @ocorrenciaID AND VeiculoSEQ = @veiculoSEQ " & _
                          "UPDATE Veiculos SET Status = 'L', StatusAnt = null, OperadorID = null WHERE VeiculoID = @veiculoID"
        AdicionaParametro(cmd, "@veiculoID", veiculoID)
        AdicionaParametro(cmd, "@veiculoSEQ", veiculoSEQ)
        AdicionaParametro(cmd, "@ocorrenciaID", ocorrenciaID)
        AdicionaParametro(cmd, "@motivo", motivo)
        Return Acesso_Dados.ExecuteNoneQuery(cmd)
    End Function

    Private Shared Sub AdicionaParametro(ByVal cmd As System.Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim prm = cmd.CreateParameter
        prm.ParameterName = nome
        prm.Value = valor
        cmd.Parameters.Add(prm)
    End Sub

End Class
