' Counts calls in an inclusive DtHr range on Ocorrencia and returns the result as a one-row table
' with column Valor. Each method opens its own connection and executes with CloseConnection, so
' loading the reader closes the connection. If execution fails, the connection is closed before
' the exception is rethrown.
Imports System.Data.SqlClient
Imports System.Text

Public Class estat

    ''' <summary>
    ''' Both bounds are inclusive, so a call stamped exactly at DtFim is counted.
    ''' </summary>
    Public Shared Function quantidadeLigacoes(DtInicio As DateTime, DtFim As DateTime) As DataTable
        Dim tb As New DataTable
        Dim dr As SqlDataReader
        Dim strExecute As New StringBuilder
        strExecute.AppendLine(" SELECT COUNT(OcorrenciaID) as Valor ")
        strExecute.AppendLine(" FROM [Ocorrencia] ")
        strExecute.AppendLine(" where Ocorrencia.DtHr >= @dtInicio and Ocorrencia.DtHr <= @dtFim ")

        Dim cn As SqlConnection = Conexao.AbreConexao
        Dim cmd As New SqlCommand(strExecute.ToString, cn)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@dtInicio", SqlDbType.DateTime)
        cmd.Parameters("@dtInicio").Value = DtInicio
        cmd.Parameters.Add("@dtFim", SqlDbType.DateTime)
        cmd.Parameters("@dtFim").Value = DtFim
        Try
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            cn.Close()
            Throw
        End Try
        ' COUNT returns a row even when nothing matches, giving Valor 0, so HasRows is true.
        If dr.HasRows Then
            tb.Load(dr)
        End If
        Return tb
    End Function

    ''' <summary>
    ''' Uses the same range as quantidadeLigacoes but counts only calls whose type description is
    ''' TROTE.
    ''' </summary>
    Public Shared Function quantidadeTrotes(DtInicio As DateTime, DtFim As DateTime) As DataTable
        Dim tb As New DataTable
        Dim dr As SqlDataReader
        Dim strExecute As New StringBuilder
        Dim cn As SqlConnection = Conexao.AbreConexao
        strExecute.AppendLine(" SELECT COUNT(Ocorrencia.OcorrenciaID) AS Valor ")
        strExecute.AppendLine(" FROM Ocorrencia INNER JOIN ")
        strExecute.AppendLine(" LigacaoTP ON Ocorrencia.LigacaoTPID = LigacaoTP.LigacaoTPID ")
        strExecute.AppendLine(" where Ocorrencia.DtHr >= @dtInicio and Ocorrencia.DtHr <= @dtFim ")
        ' The match on LigacaoTPDS is exact, and the inner join drops calls that have no matching
        ' LigacaoTPID.
        strExecute.AppendLine(" AND (LigacaoTP.LigacaoTPDS = 'TROTE') ")
        Dim cmd As New SqlCommand(strExecute.ToString, cn)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@dtInicio", SqlDbType.DateTime)
        cmd.Parameters("@dtInicio").Value = DtInicio
        cmd.Parameters.Add("@dtFim", SqlDbType.DateTime)
        cmd.Parameters("@dtFim").Value = DtFim
        Try
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            cn.Close()
            Throw
        End Try
        If dr.HasRows Then
            tb.Load(dr)
        End If
        Return tb
    End Function

End Class
