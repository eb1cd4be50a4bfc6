Imports System.Data.SqlClient
Public Class manut
    Public Shared Function manut_OperadorLogado(usuarioID As String) As DataTable
        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' Refreshes this operator's LogDT before the stale check, so the caller's own row is not
        ' reported. usuarioID goes into the SQL text and must be a plain number.
        cmd.CommandText = "Update OperadoresLogados Set LogDT = getDate() where  OperadorID =" & usuarioID
        Acesso_Dados.ExecuteNoneQuery(cmd)
        ' The same command object is reused with new text. DateDiff counts minute boundaries
        ' crossed: a LogDT of 10:00:50 gives 3 at 10:03:10 and is not listed, but gives 4 at
        ' 10:04:00 and is.
        cmd.CommandText = "SELECT OperadorID From OperadoresLogados where DateDiff(minute, LogDT, getdate()) > 3"
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function


    Public Shared Function Manutencao_St4_SolicitacaoVeic(usuarioID As String) As Integer
        Dim cmdmanut As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        ' Puts every status '4' vehicle request sent by this operator back to '0', as
        ' CorrigirFilaRadio does for one occurrence. The Integer returned is what ExecuteNoneQuery
        ' reports.
        cmdmanut.CommandText = "UPDATE FORMEQUIPE_SOLICITACAOVEICULO SET STATUSENVIO='0' Where  STATUSENVIO='4' AND OPERADORID_ENVIO=" & usuarioID
        Return Acesso_Dados.ExecuteNoneQuery(cmdmanut)
    End Function
    Public Shared Sub Manutencao_St_Veiculo_(usuarioID As String)

        Dim cmd As Data.Common.DbCommand = Acesso_Dados.CreateCommand()
        Dim dt5 As Data.DataTable

        ' Handles at most one vehicle marked '-' for this operator per call, so an operator
        ' holding several needs repeated calls.
        cmd.CommandText = "SELECT top 1 VeiculoID, StatusAnt FROM Veiculos WHERE Status='-' And OperadorID = '" & usuarioID & "'"
        dt5 = Acesso_Dados.ExecuteReader(cmd)

        If dt5.Rows.Count > 0 Then
            Dim int_VeiculoID As Integer
            int_VeiculoID = dt5.Rows(0)("VeiculoID")
            ' The four statements run as one batch, and their order matters. Status must be copied
            ' from StatusAnt before StatusAnt is cleared. The professionals must be set to 'D'
            ' while the temporary rows read by their subquery still exist, so that update comes
            ' before the Delete.
            cmd.CommandText = "Update Veiculos Set Status = StatusAnt Where VeiculoID = " & int_VeiculoID
            cmd.CommandText = cmd.CommandText & " Update Veiculos Set StatusAnt = null, OperadorID=null Where VeiculoID = " & int_VeiculoID
            cmd.CommandText = cmd.CommandText & " Update Profissionais Set Status='D' where ProfissionalID in (SELECT ProfissionalID From FORMEQUIPE_TMP_OcorrenciaVeiculoProfissional Where  VeiculoID = " & int_VeiculoID & " and ProfissionalID is not null)"
            cmd.CommandText = cmd.CommandText & " Delete From FORMEQUIPE_TMP_OcorrenciaVeiculoProfissional Where  VeiculoID = " & int_VeiculoID
            Acesso_Dados.ExecuteNoneQuery(cmd)
        End If
        dt5.Clear()
    End Sub
    ''' <summary>
    ''' True when the occurrence has a position row that was read (LeituraDTHR set) but not
    ''' forwarded (DestinoDTHR null). These are the rows OcoFilaMedico returns and
    ''' CorrigirFilaMedico closes. Closing the connection in Finally also ends the open reader.
    ''' </summary>
    Friend Shared Function PossuiCorrecaoFilaMedico(ByVal ocorrenciaId As String) As Boolean
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("SELECT [OcorrenciaID]")
        sb.AppendLine("FROM [PosicaoOcorrencias]")
        sb.AppendLine("WHERE DestinoDTHR is null and LeituraDTHR is not null")
        sb.AppendLine("AND OcorrenciaID = @ocorrenciaId")

        Dim cn As SqlConnection = Conexao.AbreConexao()
        Dim com As New SqlCommand(sb.ToString, cn)

        com.CommandType = CommandType.Text
        com.Parameters.Add("@ocorrenciaId", SqlDbType.VarChar).Value = ocorrenciaId

        Try
            Dim dr As SqlDataReader = com.ExecuteReader
            If dr.HasRows Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' True when any vehicle request of the occurrence is in status '4', the state
    ''' CorrigirFilaRadio resets to '0'.
    ''' </summary>
    Friend Shared Function PossuiCorrecaoFilaRadio(ByVal ocorrenciaId As String) As Boolean
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("SELECT Ocorrencia.OcorrenciaID")
        sb.AppendLine("FROM Ocorrencia")
        sb.AppendLine("INNER JOIN FORMEQUIPE_SolicitacaoVeiculo")
        sb.AppendLine("ON Ocorrencia.OcorrenciaID = FORMEQUIPE_SolicitacaoVeiculo.OcorrenciaID")
        sb.AppendLine("WHERE FORMEQUIPE_SolicitacaoVeiculo.StatusEnvio = '4'")
        sb.AppendLine("AND Ocorrencia.OcorrenciaID = @ocorrenciaId")

        Dim cn As SqlConnection = Conexao.AbreConexao()
        Dim com As New SqlCommand(sb.ToString, cn)

        com.CommandType = CommandType.Text
        com.Parameters.Add("@ocorrenciaId", SqlDbType.VarChar).Value = ocorrenciaId

        Try
            Dim dr As SqlDataReader = com.ExecuteReader
            If dr.HasRows Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    Friend Shared Function OcoFilaMedico(ByVal ocorrenciaId As String) As DataTable
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("SELECT")
        sb.AppendLine("    Ocorrencia.OcorrenciaID,")
        ' Formats the phone as "(DDD) number". If either column is NULL, Telefone comes back NULL
        ' under SQL Server's default null concatenation.
        sb.AppendLine("    + '(' + Ocorrencia.telefoneDDD + ') ' + Ocorrencia.telefoneNM AS Telefone,")
        sb.AppendLine("    ocorrencia.OcorrenciaApelido,")
        sb.AppendLine("    ocorrencia.DtHr,")
        sb.AppendLine("    PosicaoOcorrencias.VitimaID,")
        sb.AppendLine("    PosicaoOcorrencias.OperadorID")
        sb.AppendLine("FROM ocorrencia")
        sb.AppendLine("   INNER JOIN PosicaoOcorrencias")
        sb.AppendLine("     ON Ocorrencia.OcorrenciaID = PosicaoOcorrencias.OcorrenciaID")
        sb.AppendLine("WHERE PosicaoOcorrencias.DestinoDTHR Is NULL")
        sb.AppendLine("    AND PosicaoOcorrencias.LeituraDTHR IS NOT NULL")
        sb.AppendLine("    AND Ocorrencia.OcorrenciaID = @ocorrenciaId")

        Dim cn As SqlConnection = Conexao.AbreConexao()
        Dim com As New SqlCommand(sb.ToString, cn)

        com.CommandType = CommandType.Text
        com.Parameters.Add("@ocorrenciaId", SqlDbType.VarChar).Value = ocorrenciaId
        Dim dr As SqlDataReader
        Dim dt As New DataTable

        Try
            dr = com.ExecuteReader

            ' With no rows, Load is skipped and the caller gets a DataTable with no columns as
            ' well as no rows.
            If dr.HasRows Then
                dt.Load(dr)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
        End Try

        Return dt
    End Function
   
    ''' <summary>
    ''' Closes each pending read-but-unforwarded position row of the occurrence with
    ''' EncaminhamentoTP 94. For each of those rows it adds a new row that starts from operatorId
    ''' and goes to destination 94. Both statements share one transaction.
    ''' </summary>
    Friend Shared Function CorrigirFilaMedico(ByVal ocorrenciaId As Int64, ByVal vitimaId As Integer, ByVal operadorId As Integer) As Boolean
        Dim sbUpdate As New System.Text.StringBuilder
        Dim sbInsert As New System.Text.StringBuilder

        sbUpdate.AppendLine("UPDATE")
        sbUpdate.AppendLine("    PosicaoOcorrencias")
        sbUpdate.AppendLine("SET ")
        sbUpdate.AppendLine("    DestinoDTHR = @agora")
        sbUpdate.AppendLine("    ,EncaminhamentoTP = 94")
        sbUpdate.AppendLine("    ,txtDestino=''")
        sbUpdate.AppendLine("WHERE")
        sbUpdate.AppendLine("    OcorrenciaID = @ocorrenciaID ")
        sbUpdate.AppendLine("    AND DestinoDTHR IS NULL")
        sbUpdate.AppendLine("    AND LeituraDTHR IS NOT NULL")

        sbInsert.AppendLine("INSERT INTO")
        sbInsert.AppendLine("   PosicaoOcorrencias (")
        sbInsert.AppendLine("   ocorrenciaId,")
        sbInsert.AppendLine("   vitimaId,")
        sbInsert.AppendLine("   OrigemDTHR,")
        sbInsert.AppendLine("   OperadorOrigem,")
        sbInsert.AppendLine("   OperadorDestino,")
        sbInsert.AppendLine("   operadorId,")
        sbInsert.AppendLine("   txtOrigem,")
        sbInsert.AppendLine("   txtDestino,")
        sbInsert.AppendLine("   RegistroDT)")
        sbInsert.AppendLine("SELECT")
        sbInsert.AppendLine("   OcorrenciaID,")
        sbInsert.AppendLine("   VitimaID,")
        sbInsert.AppendLine("   @agora,")
        ' Each new row copies the occurrence and victim of the row it replaces and records
        ' operatorId as both OperadorOrigem and operadorId.
        sbInsert.AppendLine("   @operadorId, ")
        sbInsert.AppendLine("   94,")
        sbInsert.AppendLine("   @operadorId,")
        sbInsert.AppendLine("   '',")
        sbInsert.AppendLine("   '',")
        sbInsert.AppendLine("   @agora FROM PosicaoOcorrencias WHERE OcorrenciaID = @ocorrenciaID AND DestinoDTHR IS NULL AND LeituraDTHR IS NOT NULL")

        Dim cn As SqlConnection = Conexao.AbreConexao()
        ' One transaction: a failure of either statement leaves the queue as it was.
        Dim tr As SqlTransaction = cn.BeginTransaction()
        Dim comUpdate As New SqlCommand(sbUpdate.ToString, cn, tr)
        Dim comInsert As New SqlCommand(sbInsert.ToString, cn, tr)

        comUpdate.CommandType = CommandType.Text
        comUpdate.Parameters.Add("@ocorrenciaId", SqlDbType.BigInt).Value = ocorrenciaId
        comUpdate.Parameters.Add("@agora", SqlDbType.DateTime).Value = DateTime.Now

        comInsert.CommandType = CommandType.Text
        comInsert.Parameters.Add("@ocorrenciaId", SqlDbType.BigInt).Value = ocorrenciaId
        ' DateTime.Now is read separately for each command, so the closing time and the new origin
        ' time can differ slightly.
        comInsert.Parameters.Add("@agora", SqlDbType.DateTime).Value = DateTime.Now
        comInsert.Parameters.Add("@operadorId", SqlDbType.Int).Value = operadorId

        Try
            ' The insert must run first, because it selects the rows whose DestinoDTHR is still
            ' null and the update then fills DestinoDTHR on them. In the reverse order the insert
            ' would find no rows.
            comInsert.ExecuteNonQuery()
            comUpdate.ExecuteNonQuery()
            tr.Commit()

            Return True
        Catch ex As Exception
            ' Any failure is rolled back and reported only as False; the exception does not reach
            ' the caller.
            tr.Rollback()
            Return False
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Resets every status '4' vehicle request of the occurrence to '0'. This is a single statement
    ''' with no transaction.
    ''' </summary>
    Friend Shared Function CorrigirFilaRadio(ByVal ocorrenciaId As Long) As Boolean
        Dim sbUpdate As New System.Text.StringBuilder

        sbUpdate.AppendLine("UPDATE")
        sbUpdate.AppendLine("    FORMEQUIPE_SolicitacaoVeiculo")
        sbUpdate.AppendLine("SET ")
        sbUpdate.AppendLine("    StatusEnvio = '0'")
        sbUpdate.AppendLine("WHERE")
        sbUpdate.AppendLine("    OcorrenciaID = @ocorrenciaId AND StatusEnvio = '4'")

        Dim cn As SqlConnection = Conexao.AbreConexao()
        Dim comUpdate As New SqlCommand(sbUpdate.ToString, cn)

        comUpdate.CommandType = CommandType.Text
        comUpdate.Parameters.Add("@ocorrenciaId", SqlDbType.BigInt).Value = ocorrenciaId

        Try
            ' ExecuteReader still runs the UPDATE. True only means no exception was raised,
            ' including when no row matched.
            comUpdate.ExecuteReader()

            Return True
        Catch ex As Exception
            Return False
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function
End Class
