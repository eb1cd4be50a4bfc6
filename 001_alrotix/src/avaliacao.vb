Imports System.Data.SqlClient
''' <summary>
''' Shared data-access functions for one occurrence and victim: questionnaire alternatives and
''' answers, the risk fields on Ocorrencia, the ficha counters in FichaOcorrenciaVitima, diagnosis
''' CID rows, conduct history and operator names. Most functions build a command with
''' Acesso_Dados.CreateCommand, bind every value as text through adiciona_parametro, and run it with
''' Acesso_Dados.ExecuteReader, even for UPDATE, INSERT and DELETE. registra_avaliacao and
''' adiciona_conduta instead open their own SqlConnection and bind typed parameters.
''' </summary>
Public Class avaliacao
    ''' <summary>
    ''' A Nothing value is replaced by an empty string, so the database receives '' rather than
    ''' NULL. Every value goes as text, and conversion to the column type is left to the server.
    ''' </summary>
    Private Shared Sub adiciona_parametro(ByVal cmd As Data.Common.DbCommand, ByVal nome As String, ByVal valor As String)
        Dim p As Data.Common.DbParameter = cmd.CreateParameter
        p.ParameterName = nome
        p.Value = If(valor, "")
        cmd.Parameters.Add(p)
    End Sub

    'seleciona alternativas  cadastradas 
    Public Shared Function lista_alternativa_pergunta(ByVal str_questionarioID As String, ByVal str_perguntaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Only alternatives with ALTERNATIVAST = 1 are returned, in ALTERNATIVASQ order. The
        ' joined pieces have no space before WHERE and give "(NOLOCK)WHERE", which still parses
        ' because the parenthesis ends the hint. Keep a separator in mind if another clause goes
        ' there.
        cmd.CommandText = "SELECT ALTERNATIVAID, ALTERNATIVADS " & _
                          "FROM QUEST_ALTERNATIVA (NOLOCK)" & _
                          "WHERE QUESTIONARIOID=@questionarioID" & _
                                " AND PERGUNTAID=@perguntaID" & _
                                " AND ALTERNATIVAST=1 " & _
                           "ORDER BY ALTERNATIVASQ"
        adiciona_parametro(cmd, "@questionarioID", str_questionarioID)
        adiciona_parametro(cmd, "@perguntaID", str_perguntaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Inserts one answer row with typed parameters. Each id string goes through Convert.ToInt32,
    ''' or ToInt64 for the occurrence. A Nothing string becomes 0, an empty or non-numeric string
    ''' throws FormatException, and an out-of-range value throws OverflowException, so nothing is
    ''' inserted in those cases. The returned DataTable is always new and empty; success shows only
    ''' as the absence of an exception.
    ''' </summary>
    Public Shared Function registra_avaliacao(ByVal str_ocorrenciaID As String, ByVal str_vitimaID As String, ByVal str_questionarioID As String, ByVal str_ambienteID As String, ByVal str_grupoID As String, ByVal str_perguntaID As String, ByVal str_alternativaID As String, ByVal str_pergunta_texto As String, ByVal str_operadorID As String, ByVal str_Ficha As String) As DataTable
        Dim strSql As New Text.StringBuilder

        strSql.AppendLine(" Insert into QuestionarioRespostas (OcorrenciaID,VitimaID,FichaNM,QuestionarioID, ")
        strSql.AppendLine(" TPAMBIENTEID,GRPPERGUNTAID,PERGUNTAID,ALTERNATIVAID,PERGUNTATX,QUESTTABELAID,ITENSTABELAID,IgualAnterior,OperadorID, QUESTFINALIZADT, RegistroDT) ")
        strSql.AppendLine(" values(@str_ocorrenciaID, @str_vitimaID ")
        strSql.AppendLine(", @str_Ficha, @str_questionarioID ")
        strSql.AppendLine(", @str_ambienteID, @str_grupoID ")
        strSql.AppendLine(", @str_perguntaID, @str_alternativaID ")
        ' QUESTTABELAID, ITENSTABELAID and IgualAnterior are always written as the constant 1, and
        ' QUESTFINALIZADT and RegistroDT both take the server clock from getdate().
        strSql.AppendLine(", @str_pergunta_texto, 1, 1, 1 ")
        strSql.AppendLine(", @str_operadorID, getdate(), getdate()) ")

        'abre a conexao
        Dim cn As SqlClient.SqlConnection = Conexao.AbreConexao

        'define o comando
        Dim cmd As New SqlClient.SqlCommand(strSql.ToString, cn)

        'define como clausula padrao
        cmd.CommandType = CommandType.Text

        'define parametros
        cmd.Parameters.Add("@str_ocorrenciaID", SqlDbType.BigInt)
        ' The occurrence id is the only BigInt here. "3000000000" converts through ToInt64,
        ' whereas the same text in any other id overflows Convert.ToInt32.
        cmd.Parameters("@str_ocorrenciaID").Value = Convert.ToInt64(str_ocorrenciaID)

        cmd.Parameters.Add("@str_vitimaID", SqlDbType.Int)
        cmd.Parameters("@str_vitimaID").Value = Convert.ToInt32(str_vitimaID)

        cmd.Parameters.Add("@str_Ficha", SqlDbType.Int)
        cmd.Parameters("@str_Ficha").Value = Convert.ToInt32(str_Ficha)

        cmd.Parameters.Add("@str_questionarioID", SqlDbType.Int)
        cmd.Parameters("@str_questionarioID").Value = Convert.ToInt32(str_questionarioID)

        cmd.Parameters.Add("@str_ambienteID", SqlDbType.Int)
        cmd.Parameters("@str_ambienteID").Value = Convert.ToInt32(str_ambienteID)

        cmd.Parameters.Add("@str_grupoID", SqlDbType.Int)
        cmd.Parameters("@str_grupoID").Value = Convert.ToInt32(str_grupoID)

        cmd.Parameters.Add("@str_perguntaID", SqlDbType.Int)
        cmd.Parameters("@str_perguntaID").Value = Convert.ToInt32(str_perguntaID)

        cmd.Parameters.Add("@str_alternativaID", SqlDbType.Int)
        cmd.Parameters("@str_alternativaID").Value = Convert.ToInt32(str_alternativaID)

        cmd.Parameters.Add("@str_pergunta_texto", SqlDbType.VarChar)
        ' The question text is the one value passed without conversion.
        cmd.Parameters("@str_pergunta_texto").Value = str_pergunta_texto

        cmd.Parameters.Add("@str_operadorID", SqlDbType.Int)
        cmd.Parameters("@str_operadorID").Value = Convert.ToInt32(str_operadorID)

        Try
            cmd.ExecuteNonQuery()
        Finally
            ' Closes the connection whether ExecuteNoneQuery succeeds or throws; the exception
            ' itself still reaches the caller.
            cn.Close()
        End Try

        Return New DataTable

    End Function

    Public Shared Function seleciona_ficha_questionario(ByVal str_ocorrenciaID As String, ByVal str_vitimaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Returns each distinct FichaNM and TPAMBIENTEID pair answered for the occurrence and
        ' victim, ordered by environment and then ficha. These are the @ficha and @tpambienteID
        ' filters that seleciona_resposta takes.
        cmd.CommandText = "SELECT distinct FichaNM, TPAMBIENTEID from QuestionarioRespostas where ocorrenciaID = @ocorrenciaID and vitimaID = @vitimaID order by TPAMBIENTEID, fichaNM"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function seleciona_resposta(ByVal str_ocorrenciaID As String, ByVal str_vitimaID As String, ByVal str_ficha As String, ByVal str_pergunta As String, ByVal str_tpambienteID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' The LEFT JOIN keeps an answer even when no QUEST_ALTERNATIVA row matches, and
        ' ALTERNATIVADS is then NULL. The join compares only PERGUNTAID and ALTERNATIVAID, not the
        ' questionnaire, so a pair present in several questionnaires returns the answer once per
        ' matching alternative row.
        cmd.CommandText = "SELECT TPAMBIENTEID, ALTERNATIVADS, PERGUNTATX, OperadorID, RegistroDT from QuestionarioRespostas T1 " & _
                          " LEFT join QUEST_ALTERNATIVA T2 on T1.PERGUNTAID = T2.PERGUNTAID  AND T1.ALTERNATIVAID=T2.ALTERNATIVAID " & _
                          " where ocorrenciaID = @ocorrenciaID and vitimaID = @vitimaID and FichaNM = @ficha and TPAMBIENTEID = @tpambienteID and T1.PERGUNTAID = @pergunta"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)
        adiciona_parametro(cmd, "@ficha", str_ficha)
        adiciona_parametro(cmd, "@tpambienteID", str_tpambienteID)
        adiciona_parametro(cmd, "@pergunta", str_pergunta)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function seleciona_avaliacao_risco(ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Returns both RISCOCOD and Risco_Comprovado. atualiza_risco writes only Risco_Comprovado,
        ' so the two can differ.
        cmd.CommandText = "SELECT RISCOCOD, Risco_Comprovado  from Ocorrencia  " & _
                          " where ocorrenciaID = @ocorrenciaID"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function atualiza_risco(ByVal str_ocorrenciaID As String, ByVal str_RiscoCOD As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Only Risco_Comprovado changes; RISCOCOD stays as stored. The statement runs through
        ' ExecuteReader, the same path the queries use.
        cmd.CommandText = "UPDATE OCORRENCIA SET  Risco_Comprovado = @RiscoCOD where ocorrenciaID = @ocorrenciaID"
        adiciona_parametro(cmd, "@RiscoCOD", str_RiscoCOD)
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    'AVALIACAO PACIENTE
    Public Shared Function busca_fichaNM(ByVal str_vitimaID As String, ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Reads the three counters FichaDistancia, FichaLocal and FichaTransporte; atualiza_ficha
        ' advances one of them by column name.
        cmd.CommandText = "SELECT FichaDistancia, FichaLocal, FichaTransporte " & _
                           "FROM FichaOcorrenciaVitima (NOLOCK)" & _
                           "WHERE ocorrenciaID =@ocorrenciaID" & _
                                " AND vitimaID =@vitimaID"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function atualiza_ficha(ByVal str_campo As String, ByVal str_ficha As String, ByVal str_ocorrenciaID As String, ByVal str_vitimaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' The column name goes into the SQL text inside brackets with each ] doubled, so it stays
        ' a single bracketed identifier. The value is CInt(str_ficha) + 1 written as a literal:
        ' str_campo "FichaLocal" with str_ficha "4" gives SET [FichaLocal] = 5. The increment
        ' starts from the caller's value, not the stored one, so two calls with the same str_ficha
        ' write the same number. A non-numeric str_ficha throws InvalidCastException before any
        ' command runs.
        cmd.CommandText = "UPDATE FichaOcorrenciaVitima" & _
                           " SET  [" & Replace(str_campo, "]", "]]") & "] = " & CStr(CInt(str_ficha) + 1) & _
                           " where ocorrenciaID = @ocorrenciaID" & _
                           " and VitimaID = @vitimaID"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function


    'hd
    Public Shared Function adiciona_hp(ByVal str_cid As String, ByVal str_ocorrenciaID As String, ByVal str_vitimaID As String, ByVal str_OperadorID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Adds one CID row stamped with the server time and the fixed CID_TP 'F'. Nothing checks
        ' for an existing row, so repeating the call stores the same CID again; exclui_hd later
        ' removes all such copies together.
        cmd.CommandText = "INSERT INTO OCORRENCIA_AVALIACAO_PACIENTE_CID " & _
                          "(OCORRENCIAID,VITIMAID,OPERADORID,CID,DTHR,CID_TP)" & _
                          " VALUES (@ocorrenciaID, @vitimaID, @OperadorID, @cid,getdate(),'F')"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)
        adiciona_parametro(cmd, "@OperadorID", str_OperadorID)
        adiciona_parametro(cmd, "@cid", str_cid)

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function busca_hp(ByVal str_vitimaID As String, ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' The INNER JOIN drops any stored CID that has no CIDX row. The CID column joins code and
        ' description, so "X1" and "Desc" give "X1 - Desc". Under SQL Server's default null
        ' concatenation, a NULL description makes the whole column NULL. Rows come oldest first by
        ' DTHR.
        cmd.CommandText = " SELECT (T2.CIDXCOD + ' - ' + T2.CIDXDS) AS CID, CIDXCOD " & _
                          "FROM OCORRENCIA_AVALIACAO_PACIENTE_CID T1 (NOLOCK)" & _
                          " INNER JOIN CIDX T2 (NOLOCK)" & _
                          " ON T1.CID =T2.CIDXCOD " & _
                          " WHERE  OCORRENCIAID=@ocorrenciaID AND VITIMAID=@vitimaID" & _
                          " ORDER BY DTHR ASC"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    'conduta

    Public Shared Function busca_veiculo_ocorrencia(ByVal str_ocorrenciaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' DISTINCT collapses the several professional rows of one vehicle into a single row per
        ' vehicle. The inner join drops vehicles that have no Veiculos row.
        cmd.CommandText = "SELECT distinct FORMEQUIPE_OcorrenciaVeiculoProfissional.VeiculoID, Veiculos.VeiculoDS, FORMEQUIPE_OcorrenciaVeiculoProfissional.OcorrenciaID " & _
                          "FROM FORMEQUIPE_OcorrenciaVeiculoProfissional INNER JOIN Veiculos ON FORMEQUIPE_OcorrenciaVeiculoProfissional.VeiculoID = Veiculos.VeiculoID " & _
                          "WHERE (((FORMEQUIPE_OcorrenciaVeiculoProfissional.OcorrenciaID)=@ocorrenciaID))"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Inserts one conduct entry with typed parameters and the server time in DTHR_CONDUTA. As in
    ''' registra_avaliacao, a non-numeric occurrence or victim id throws before the insert, and
    ''' success returns an empty DataTable.
    ''' </summary>
    Public Shared Function adiciona_conduta(ByVal str_veiculo As String, ByVal str_ocorrenciaID As String, ByVal str_vitimaID As String, ByVal str_obs As String) As DataTable
        Dim strSql As New Text.StringBuilder

        strSql.AppendLine(" INSERT INTO HISTORICO_CONDUTA (OCORRENCIAID,VITIMAID,VEICULOID,DTHR_CONDUTA,OBS_MEDICO) ")
        strSql.AppendLine(" VALUES (@str_ocorrenciaID, @str_vitimaID, @str_veiculo, getdate(), @str_obs) ")

        'abre a conexao
        Dim cn As SqlClient.SqlConnection = Conexao.AbreConexao

        'define o comando
        Dim cmd As New SqlClient.SqlCommand(strSql.ToString, cn)

        'define como clausula padrao
        cmd.CommandType = CommandType.Text

        'define parametros
        cmd.Parameters.Add("@str_ocorrenciaID", SqlDbType.BigInt)
        cmd.Parameters("@str_ocorrenciaID").Value = Convert.ToInt64(str_ocorrenciaID)

        cmd.Parameters.Add("@str_vitimaID", SqlDbType.Int)
        cmd.Parameters("@str_vitimaID").Value = Convert.ToInt32(str_vitimaID)

        Dim int_veiculo As Integer
        ' The vehicle is optional. Any value IsNumeric rejects, including empty text or Nothing,
        ' is stored as 0. busca_conduta's LEFT JOIN then shows no VEICULODS unless a vehicle with
        ' id 0 exists.
        If IsNumeric(str_veiculo) Then
            int_veiculo = Convert.ToInt32(str_veiculo)
        Else
            int_veiculo = 0
        End If

        cmd.Parameters.Add("@str_veiculo", SqlDbType.Int)
        cmd.Parameters("@str_veiculo").Value = int_veiculo

        cmd.Parameters.Add("@str_obs", SqlDbType.VarChar)
        cmd.Parameters("@str_obs").Value = str_obs


        Try
            cmd.ExecuteNonQuery()
        Finally
            cn.Close()
        End Try

        Return New DataTable
    End Function

    Public Shared Function busca_conduta(ByVal str_ocorrenciaID As String, ByVal str_VitimaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Returns the newest conduct first. The LEFT JOIN keeps entries whose VEICULOID, such as
        ' the 0 written by adiciona_conduta, has no Veiculos row.
        cmd.CommandText = "Select T1.OBS_MEDICO, T1.DTHR_CONDUTA, T2.VEICULODS " & _
                         "FROM HISTORICO_CONDUTA T1 (NOLOCK) " & _
                         " LEFT JOIN Veiculos T2 (NOLOCK) ON T1.VEICULOID=T2.VEICULOID " & _
                         "where T1.OCORRENCIAID=@ocorrenciaID AND VITIMAID = @vitimaID" & _
                         " order by DTHR_CONDUTA DESC"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_VitimaID)

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Shared Function busca_operador(ByVal str_operadorID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Resolves an operator id, such as the OperadorID returned by seleciona_resposta, to its
        ' name.
        cmd.CommandText = "Select OperadorNM from Operadores where OperadorID = @operadorID"
        adiciona_parametro(cmd, "@operadorID", str_operadorID)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function exclui_hd(ByVal str_hd As String, ByVal str_ocorrenciaID As String, ByVal str_vitimaID As String) As DataTable
        Dim cmd As Data.Common.DbCommand
        cmd = Acesso_Dados.CreateCommand
        ' Deletes every row matching the occurrence, victim and CID code, so duplicates added by
        ' adiciona_hp all go at once.
        cmd.CommandText = "DELETE FROM  OCORRENCIA_AVALIACAO_PACIENTE_CID WHERE ocorrenciaID = @ocorrenciaID and VitimaID = @vitimaID and CID = @hd"
        adiciona_parametro(cmd, "@ocorrenciaID", str_ocorrenciaID)
        adiciona_parametro(cmd, "@vitimaID", str_vitimaID)
        adiciona_parametro(cmd, "@hd", str_hd)
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

End Class
