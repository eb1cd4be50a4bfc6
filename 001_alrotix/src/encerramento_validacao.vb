' Decides whether an occurrence may be closed and returns the first blocking reason as the text of
' an ErroEncerramento value, where "0" means closing may go on. Encerramento runs its checks in a
' fixed order: vehicle requests, vehicle movements, pending management decisions, the operator's
' profession, a missing type, and then linked occurrences. Each later check runs only while the
' code is still ZERO_ERRO. The linked check walks RelacionaOcorrencias recursively through
' ProcuraVeiculoAssociado and applies VeiculosVinculadosCheck to the rows it finds.
' OcorrenciaVinculada walks the same relation to list the linked ids as text.
Imports System.Data.SqlClient
Imports System.Text

Public Class encerramento_validacao

    ''' <summary>
    ''' These values are stored in String variables, so callers receive the number as text, for
    ''' example "2" for VEICULO_VINCULADO.
    ''' </summary>
    Public Enum ErroEncerramento
        ZERO_ERRO = 0
        ENVIO_PENDENTE = 1
        VEICULO_VINCULADO = 2
        CONCLUSAO_PENDENTE = 3
        OPERADOR_NAO_MEDICO = 4
        TIPO_MOTIVO_PENDENTE = 5
        RISCO_PENDENTE = 6
        VEICULO_OCORRENCIA_VINCULADA_PENDENTE = 7
        VEICULO_OCORRENCIA_VINCULADA = 8
    End Enum

    Private Shared Sub AdicionaParametro(objcmd As System.Data.Common.DbCommand, nome As String, valor As String)
        Dim objparam As System.Data.Common.DbParameter = objcmd.CreateParameter()
        objparam.ParameterName = nome
        objparam.Value = If(valor, "")
        objcmd.Parameters.Add(objparam)
    End Sub

    Public Shared Function Encerramento(OcorrenciaID As String, ProfissionalTP As String) As String

        Dim strCodEncerramento As String = ""
        Dim blnHistorico As Boolean

        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        AdicionaParametro(objcmd, "@ocorrenciaId", OcorrenciaID)
        'GERA SELECT PARA ENCONTRAR VEÍCULO NA TABELA FORMEQUIPE_SolicitacaoVeiculo COM STATUS PENDENTE 
        objcmd.CommandText = "Select SolicitacaoID,VeiculoSeq,StatusEnvio,CancelTP From FORMEQUIPE_SolicitacaoVeiculo where OcorrenciaID = @ocorrenciaId and (StatusEnvio='0' or StatusEnvio='1' or StatusEnvio='4')"
        Dim objds As DataTable

        objds = Acesso_Dados.ExecuteReader(objcmd)
        ' When no request has StatusEnvio 0, 1 or 4, the code goes straight to ZERO_ERRO and the
        ' movement and decision checks inside this branch are skipped.
        If objds.Rows.Count > 0 Then
            objds.Clear()
            ' Among those requests, any with status 0 blocks with ENVIO_PENDENTE before movements
            ' are examined.
            objcmd.CommandText = "Select SolicitacaoID,VeiculoSeq,StatusEnvio,CancelTP From FORMEQUIPE_SolicitacaoVeiculo where OcorrenciaID = @ocorrenciaId and (StatusEnvio='0')"
            objds = Acesso_Dados.ExecuteReader(objcmd)

            If objds.Rows.Count > 0 Then
                strCodEncerramento = ErroEncerramento.ENVIO_PENDENTE
                objds.Clear()

            Else
                objds.Clear()
                '    BUSCA SE TEM SAÍDA DE VIATURA:
                objcmd.CommandText = "Select * From OcorrenciaMovimentacao where OcorrenciaID = @ocorrenciaId"
                'Faz consulta
                objds = Acesso_Dados.ExecuteReader(objcmd)

                ' verifica se existe saída, se houver entra no if e verifica se a viatura deixou o local
                If objds.Rows.Count > 0 Then
                    ' A movement whose RetornoDestinoDT is NULL (ToString gives "") marks a
                    ' vehicle that has not returned, and one such row is enough to block.
                    For i = 0 To objds.Rows.Count - 1
                        If objds.Rows(i).Item("RetornoDestinoDT").ToString = "" Then
                            blnHistorico = True
                        End If
                    Next
                    objds.Clear()


                    If blnHistorico = True Then
                        strCodEncerramento = ErroEncerramento.VEICULO_VINCULADO
                    Else
                        ' PROCURA SE HÁ DECISÃO GESTORA PENDENTE
                        objcmd.CommandText = "SELECT OCORRENCIAID FROM HISTORICO_DECISAO_GESTORA WHERE OCORRENCIAID=@ocorrenciaId AND STATUS='N'"
                        objds = Acesso_Dados.ExecuteReader(objcmd)
                        If objds.Rows.Count <> 0 Then
                            blnHistorico = True
                        End If
                        objds.Clear()

                        If blnHistorico = True Then
                            strCodEncerramento = ErroEncerramento.CONCLUSAO_PENDENTE
                        Else
                            strCodEncerramento = ErroEncerramento.ZERO_ERRO
                        End If
                    End If
                Else
                    ' Requests exist but no movement is recorded, and this is also treated as
                    ' VEICULO_VINCULADO.
                    strCodEncerramento = ErroEncerramento.VEICULO_VINCULADO
                End If

            End If
        Else
            strCodEncerramento = ErroEncerramento.ZERO_ERRO
        End If

        ' VERIFICA_PROF_ENCERRAMENTO returns "1" or "0", and the text is converted for the
        ' comparison with 1. Because the inner operator is And, the lookup runs whenever the code
        ' is still ZERO_ERRO. Example: a doctor among the destination operators together with
        ' ProfissionalTP "TARM" gives OPERADOR_NAO_MEDICO.
        If strCodEncerramento = ErroEncerramento.ZERO_ERRO AndAlso (VERIFICA_PROF_ENCERRAMENTO(OcorrenciaID) = 1 And ProfissionalTP <> "MEDICO") Then
            ' OPERADOR NÃO É MEDICO
            strCodEncerramento = ErroEncerramento.OPERADOR_NAO_MEDICO
        End If

        ' Repeats the pending-decision query so that it also covers occurrences that skipped the
        ' first branch because they had no active vehicle request.
        If strCodEncerramento = ErroEncerramento.ZERO_ERRO Then
            ' procura se histórico não é nulo
            objcmd.CommandText = "SELECT OCORRENCIAID FROM HISTORICO_DECISAO_GESTORA WHERE OCORRENCIAID=@ocorrenciaId AND STATUS='N'"
            objds = Acesso_Dados.ExecuteReader(objcmd)
            If objds.Rows.Count > 0 Then

                strCodEncerramento = ErroEncerramento.CONCLUSAO_PENDENTE
            End If
            objds.Clear()
        End If

        If strCodEncerramento = ErroEncerramento.ZERO_ERRO Then
            'procura se o tipo de motivo é vazio. Caso seja e o profissional seja médico, retornará erro
            objcmd.CommandText = "SELECT tipoID, motivoID, ligacaoTPID FROM OCORRENCIA WHERE OCORRENCIAID=@ocorrenciaId"
            objds = Acesso_Dados.ExecuteReader(objcmd)
            ' Requires an OCORRENCIA row for the id, since Rows(0) is read without a count check.
            ' These rules apply only when tipoID is empty.
            If objds.Rows(0)("tipoID").ToString = String.Empty Then
                If ProfissionalTP = "MEDICO" Then
                    ' For a doctor, only ligacaoTPID 2, 3, 4 or 6 allow closing without a type.
                    ' CInt needs a non-NULL ligacaoTPID here.
                    Select Case CInt(objds.Rows(0)("ligacaoTPID"))
                        Case 2, 3, 4, 6
                            strCodEncerramento = ErroEncerramento.ZERO_ERRO
                        Case Else
                            strCodEncerramento = ErroEncerramento.TIPO_MOTIVO_PENDENTE
                    End Select
                End If
                If ProfissionalTP = "TARM" Then
                    ' For TARM, ligacaoTPID 11 blocks with OPERADOR_NAO_MEDICO. Any other value
                    ' leaves the code unchanged.
                    If objds.Rows(0)("ligacaoTPID").ToString = "11" Then
                        strCodEncerramento = ErroEncerramento.OPERADOR_NAO_MEDICO
                    End If
                End If
            End If
            objds.Clear()
        End If

        If strCodEncerramento = ErroEncerramento.ZERO_ERRO Then
            ' Convert.ToInt64 requires OcorrenciaID to be numeric text. Only this last check looks
            ' beyond the occurrence itself.
            strCodEncerramento = ProcuraVeiculoAssociado(Convert.ToInt64(OcorrenciaID), strCodEncerramento)
        End If

        Return strCodEncerramento

    End Function

    ''' <summary>
    ''' For each row that lists this id as OcorrenciaS, it first recurses into that row's
    ''' OcorrenciaP, passing the current code along. Only while the result is still ZERO_ERRO does
    ''' it run VeiculosVinculadosCheck over the rows found at this level. Example: if 10 is linked
    ''' under 20, a call for 10 first handles 20 and its links, then checks 20's vehicles. No
    ''' visited set is kept, so it relies on RelacionaOcorrencias having no cycles.
    ''' </summary>
    Public Shared Function ProcuraVeiculoAssociado(ocorrenciaId As Long, codEncerramento As String) As String
        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand

        Dim codEncerramentoTemp As String = codEncerramento
        Dim objDsOcorrenciaVinculada As DataTable
        objDsOcorrenciaVinculada = TabOcorrenciasVinculadas(ocorrenciaId)
        If objDsOcorrenciaVinculada.Rows.Count > 0 Then
            For Each odrPai As DataRow In objDsOcorrenciaVinculada.Rows
                codEncerramentoTemp = ProcuraVeiculoAssociado(odrPai("OcorrenciaP"), codEncerramentoTemp)
                If codEncerramentoTemp = ErroEncerramento.ZERO_ERRO Then
                    Dim objDsOcorrenciaVinculada2 As DataTable
                    objDsOcorrenciaVinculada2 = TabOcorrenciasVinculadas(odrPai("OcorrenciaP"))
                    ' Both branches pass the same table, objDsOcorrenciaVinculada. Whether the
                    ' parent has further links only changes how many times the check repeats, not
                    ' its input.
                    If objDsOcorrenciaVinculada2.Rows.Count > 0 Then
                        For Each odrFilho As DataRow In objDsOcorrenciaVinculada2.Rows
                            Dim dsVeiculosVinculados As Long
                            dsVeiculosVinculados = odrPai("OcorrenciaP")
                            codEncerramentoTemp = VeiculosVinculadosCheck(objDsOcorrenciaVinculada)
                        Next
                    Else
                        codEncerramentoTemp = VeiculosVinculadosCheck(objDsOcorrenciaVinculada)
                    End If
                End If

            Next
        End If

        Return codEncerramentoTemp
    End Function

    ''' <summary>
    ''' Returns the OcorrenciaP rows linked to the given id as OcorrenciaS. The id is a Long and is
    ''' written into the SQL as a number.
    ''' </summary>
    Public Shared Function TabOcorrenciasVinculadas(OcorrenciaId As Long) As DataTable
        Dim objds As DataTable

        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand


        objcmd.CommandText = "SELECT OcorrenciaP, OcorrenciaS FROM RelacionaOcorrencias WHERE OcorrenciaS = " & OcorrenciaId
        objds = Acesso_Dados.ExecuteReader(objcmd)

        Return objds
    End Function


    ''' <summary>
    ''' Applies Encerramento's vehicle rules to each OcorrenciaP in the table but reports the linked
    ''' codes 7 and 8. The code is never reset to 0 once raised, and a later row can replace it with
    ''' another non-zero code, so the result is the code set by the last blocking row.
    ''' </summary>
    Public Shared Function VeiculosVinculadosCheck(ocorrencias As DataTable) As String
        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand


        Dim objds As DataTable
        ' CInt of the enum assigned to a String gives "0", which matches the text form the callers
        ' compare against.
        Dim strCodEncerramento As String = CInt(ErroEncerramento.ZERO_ERRO)
        Dim blnHistorico As Boolean

        For Each row As DataRow In ocorrencias.Rows
            Dim ocorrenciaFilha As Long = CLng(row("OcorrenciaP"))
            objcmd.CommandText = "Select SolicitacaoID,VeiculoSeq,StatusEnvio,CancelTP From FORMEQUIPE_SolicitacaoVeiculo where OcorrenciaID = " & ocorrenciaFilha & " and (StatusEnvio='0' or StatusEnvio='1' or StatusEnvio='4')"
            objds = Acesso_Dados.ExecuteReader(objcmd)

            If objds.Rows.Count > 0 Then
                objds.Clear()
                objcmd.CommandText = "Select SolicitacaoID,VeiculoSeq,StatusEnvio,CancelTP From FORMEQUIPE_SolicitacaoVeiculo where OcorrenciaID = " & ocorrenciaFilha & " and (StatusEnvio='0')"
                objds = Acesso_Dados.ExecuteReader(objcmd)

                If objds.Rows.Count > 0 Then
                    strCodEncerramento = CInt(ErroEncerramento.VEICULO_OCORRENCIA_VINCULADA_PENDENTE)
                    objds.Clear()
                Else
                    objds.Clear()
                    '    BUSCA SE TEM SAÍDA DE VIATURA:
                    objcmd.CommandText = "Select * From OcorrenciaMovimentacao where OcorrenciaID = " & ocorrenciaFilha
                    'Faz consulta
                    objds = Acesso_Dados.ExecuteReader(objcmd)

                    ' verifica se existe saída, se houver entra no if e verifica se a viatura deixou o local
                    If objds.Rows.Count > 0 Then
                        For i = 0 To objds.Rows.Count - 1
                            If objds.Rows(i).Item("RetornoDestinoDT").ToString = "" Then
                                blnHistorico = True
                            End If
                        Next
                        objds.Clear()
                        If blnHistorico = True Then
                            strCodEncerramento = CInt(ErroEncerramento.VEICULO_OCORRENCIA_VINCULADA)
                        End If
                    Else
                        ' A linked occurrence with requested vehicles but no movement rows also
                        ' counts as still holding a vehicle.
                        strCodEncerramento = CInt(ErroEncerramento.VEICULO_OCORRENCIA_VINCULADA)
                    End If
                End If
            End If
        Next

        Return strCodEncerramento

    End Function

    '===========FUNÇÕES EXTRAS PARA O PROCESSO DE ENCERRAMENTO!
    Public Shared Function VERIFICA_PROF_ENCERRAMENTO(OcorrenciaID As String) As String
        ' Returns "1" when any destination operator recorded in POSICAOOCORRENCIAS for the
        ' occurrence has PROFISIONALTP MEDICO, and "0" otherwise, including when there are no
        ' position rows. It runs one extra query per position row.
        Dim objcmd As System.Data.Common.DbCommand
        objcmd = Acesso_Dados.CreateCommand
        Dim objds As DataTable
        Dim objdsProf As DataTable
        Dim profissional As String = ""

        objcmd.CommandText = " SELECT OCORRENCIAID,OPERADORDESTINO FROM POSICAOOCORRENCIAS WHERE OCORRENCIAID=@ocorrenciaId"
        AdicionaParametro(objcmd, "@ocorrenciaId", OcorrenciaID)
        objds = Acesso_Dados.ExecuteReader(objcmd)
        For j As Integer = 0 To objds.Rows.Count - 1

            ' somente MEDICO pode encerrar ficha
            objcmd.CommandText = "SELECT PROFISIONALTP FROM OPERADORESDADOS WHERE OPERADORID=" & objds.Rows(j).Item("OPERADORDESTINO") & " AND PROFISIONALTP='MEDICO'"
            objdsProf = Acesso_Dados.ExecuteReader(objcmd)

            If objdsProf.Rows.Count > 0 Then
                profissional = "MEDICO"
            End If

            objdsProf.Clear()
        Next j
        objds.Clear()


        ' The function name itself serves as the result variable before it is returned.
        If profissional = "MEDICO" Then
            VERIFICA_PROF_ENCERRAMENTO = "1"
        Else
            VERIFICA_PROF_ENCERRAMENTO = "0"
        End If

        Return VERIFICA_PROF_ENCERRAMENTO
    End Function

    ''' <summary>
    ''' Writes the given LigacaoTPID to one occurrence. The value returned by ExecuteNoneQuery is
    ''' discarded.
    ''' </summary>
    Public Shared Sub encerramento_atualiza_ligacaoTPID(ligacaoTPID As String, ocorrenciaID As String)
        Dim objcmd As System.Data.Common.DbCommand
        Dim strSQL As String = ""
        objcmd = Acesso_Dados.CreateCommand
        strSQL = strSQL & " Update Ocorrencia Set " & _
                            " LigacaoTPID=@ligacaoTPID" & _
                            " where OcorrenciaID = @ocorrenciaId"

        objcmd.CommandText = objcmd.CommandText & strSQL
        AdicionaParametro(objcmd, "@ligacaoTPID", ligacaoTPID)
        AdicionaParametro(objcmd, "@ocorrenciaId", ocorrenciaID)

        Acesso_Dados.ExecuteNoneQuery(objcmd)
    End Sub

    ''' <summary>
    ''' Builds text such as " #20 #30" listing every occurrence reachable upward through OcorrenciaS
    ''' to OcorrenciaP, depth first: each partner is appended, followed by its own partners.
    ''' Example: 10 linked to 20 and 20 linked to 30 gives " #20 #30" for 10. Returns "" when there
    ''' are no links.
    ''' </summary>
    Public Shared Function OcorrenciaVinculada(ByVal ocorrenciaId As Long) As String
        Dim strQuery As New StringBuilder
        Dim retorno As New StringBuilder
        strQuery.AppendLine(" SELECT OcorrenciaP FROM RelacionaOcorrencias")
        strQuery.AppendLine(" WHERE OcorrenciaS = @ocorrenciaId")

        Dim cn As SqlConnection = Conexao.AbreConexao
        Dim cmd As New SqlCommand(strQuery.ToString, cn)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@ocorrenciaId", SqlDbType.BigInt).Value = ocorrenciaId
        Try
            ' Load consumes the reader before the recursion. This level's connection stays open
            ' until its Finally runs, so each level of depth holds one open connection.
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            If dr.HasRows Then

                Dim dtOcorrencia As New DataTable
                dtOcorrencia.Load(dr)

                For Each row As DataRow In dtOcorrencia.Rows
                    retorno.Append(" #" & row.Item("OcorrenciaP"))
                    Dim concatena As String = OcorrenciaVinculada(Convert.ToInt64(row.Item("OcorrenciaP")))
                    If concatena.Length <> 0 Then
                        retorno.Append(concatena)
                    End If
                Next

            End If
            Return retorno.ToString
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function


End Class
