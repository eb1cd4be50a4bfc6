Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Configuration

''' <summary>
''' Holds only Shared members, so it keeps no instance state; every method opens its own connection
''' through Conexao.AbreConexao or runs a command built by Acesso_Dados.CreateCommand. The
''' response-time members form one flow. registraTempoResposta chooses between
''' InsereTempoRespostaComItens, UpdateregistraTempoResposta and UpdateregistraTempoRespostaTrote.
''' Together they keep a TEMPO_RESPOSTA header per occurrence and its TEMPO_RESP_ITENS rows.
''' </summary>
Public Class ocorrencia


#Region "Enumerator"

    ''' <summary>
    ''' Codes of the response-time events, written as integers into COD_EVENTO_INICIO and
    ''' COD_EVENTO_FIM. Their order matters: tempoRespostaTempoMax takes MAX(COD_EVENTO_FIM), and
    ''' the callers grade that number as 6 or less, 7 to 8, or above 8, so renumbering a member
    ''' changes the grade. NULO (0) is accepted as an end event by registraTempoResposta.
    ''' </summary>
    Public Enum EventosTempo

        NULO = 0
        INICIA_OCORRENCIA = 1
        ENVIADO_FILA = 2
        MEDICO_CAPTURA = 3
        MEDICO_DECISAO = 4
        RADIO_CAPTURA = 5
        RADIO_ENVIA_RECURSO = 6
        EQUIPE_SAI_BASE = 7
        EQUIPE_CHEGA_LOCAL = 8
        EQUIPE_SAI_LOCAL = 9
        EQUIPE_CHEGA_DESTINO = 10
        EQUIPE_LIBERA_OCORRENCIA = 11
        TROTE = 12

    End Enum

    ''' <summary>
    ''' Compared with the isEquipe argument of registraTempoResposta. SIM (1) makes a call count as
    ''' a team event on both the start and end paths. The raw argument, not this enum, is what
    ''' registraTempoRespostaItens stores in COD_EQUIPE.
    ''' </summary>
    Enum isEquipe
        NAO = 0
        SIM = 1
    End Enum

    ''' <summary>
    ''' Chooses the path through the response-time code. INICIAR inserts items with start columns,
    ''' FINALIZAR closes every open item, and CONCLUIR closes the header and grades the ended items.
    ''' The numeric value of FINALIZAR (1) is also what gets written into TEMPO_RESPOSTA.FINALIZADO
    ''' when a header is closed.
    ''' </summary>
    Enum typeEventStartEnd
        INICIAR = 0
        FINALIZAR = 1
        CONCLUIR = 2
    End Enum

    ''' <summary>
    ''' Values written to the ATIVO columns. INATIVO (0) is set on new headers and on items closed
    ''' by FINALIZAR; GRAU1 to GRAU3 are the grades CONCLUIR derives from the highest end-event
    ''' code. Items are inserted with ATIVO NULL, and that NULL is how the queries tell open items
    ''' apart.
    ''' </summary>
    Enum isGrau
        INATIVO = 0
        GRAU1 = 1
        GRAU2 = 2
        GRAU3 = 3
    End Enum

#End Region
    ''' <summary>
    ''' Entry point for recording one response-time event. On the start path an accepted event may
    ''' create the header and always adds a new item; on the end path only rows that already exist
    ''' are updated. The parameters typeEventStartEnd and isEquipe shadow the enum names, which is
    ''' why the enums are reached through the class name ocorrencia.
    ''' </summary>
    Public Shared Sub registraTempoResposta(ByVal numeroOcorrencia As Long?,
                                             ByVal codUsuario As Integer?,
                                             ByVal descEvento As Integer?,
                                             ByVal dtEvento As Date,
                                             ByVal isEquipe As Integer?,
                                             ByVal typeEventStartEnd As Integer)


        Dim strSql = New StringBuilder
        Dim eventoIniciaOcorrencia As Boolean?
        Dim eventoCapturaMedico As Boolean?
        Dim eventoMedicoDeCaptura As Boolean?
        Dim eventoRadioGrauRisco1 As Boolean?
        Dim eventoRadioGrauRisco2 As Boolean?
        Dim eventoIsEquipe As Boolean?

        ' INICIAR path: the call goes on only for INICIA_OCORRENCIA, MEDICO_CAPTURA or
        ' RADIO_CAPTURA, or when isEquipe is SIM. Any other start event is dropped without a
        ' write.
        If typeEventStartEnd = ocorrencia.typeEventStartEnd.INICIAR Then


            ' The event tests and the team flag are folded step by step into eventoIsEquipe, which
            ' ends up True for event 1, 3 or 5, or for isEquipe 1. For example, event 7 with
            ' isEquipe 0 gives False at every step and nothing is recorded. Comparisons with a
            ' Nothing descEvento yield Nothing, and an If on Nothing takes the False side.
            eventoIniciaOcorrencia = descEvento = EventosTempo.INICIA_OCORRENCIA
            eventoCapturaMedico = descEvento = EventosTempo.MEDICO_CAPTURA
            eventoMedicoDeCaptura = eventoIniciaOcorrencia Or eventoCapturaMedico

            eventoRadioGrauRisco1 = descEvento = EventosTempo.RADIO_CAPTURA
            eventoRadioGrauRisco2 = eventoMedicoDeCaptura Or eventoRadioGrauRisco1

            eventoIsEquipe = isEquipe = ocorrencia.isEquipe.SIM
            eventoIsEquipe = eventoRadioGrauRisco2 Or eventoIsEquipe

            If eventoIsEquipe Then

                ' Branches are tried in order and at most one insert happens. This first branch
                ' takes every accepted event other than MEDICO_CAPTURA and RADIO_CAPTURA when the
                ' user is not a doctor. VB And does not short-circuit, so isMedico runs its two
                ' lookups on every call that gets here, whatever the event. The Not applies to the
                ' whole comparison descEvento = MEDICO_CAPTURA.
                If Not descEvento = EventosTempo.MEDICO_CAPTURA And descEvento <> EventosTempo.RADIO_CAPTURA And Not isMedico(codUsuario) Then

                    InsereTempoRespostaComItens(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

                ElseIf descEvento = EventosTempo.MEDICO_CAPTURA And isMedico(codUsuario) And tempoRespostaReturnEventoInicio(numeroOcorrencia, ocorrencia.EventosTempo.MEDICO_CAPTURA) = False Then

                    ' Reached for MEDICO_CAPTURA by a doctor. The capture is stored only if no
                    ' item of this occurrence already starts with MEDICO_CAPTURA, so repeated
                    ' captures keep the first time. A non-doctor's MEDICO_CAPTURA matches none of
                    ' these branches unless isEquipe is SIM.
                    InsereTempoRespostaComItens(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

                ElseIf descEvento = EventosTempo.INICIA_OCORRENCIA Then

                    ' Only doctors reach this branch with INICIA_OCORRENCIA, because the first
                    ' branch already took it for everyone else. Both paths insert, so the start of
                    ' an occurrence is recorded for any user with no duplicate check.
                    InsereTempoRespostaComItens(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

                ElseIf descEvento = EventosTempo.RADIO_CAPTURA And tempoRespostaReturnEventoInicio(numeroOcorrencia, ocorrencia.EventosTempo.RADIO_CAPTURA) = False Then

                    ' RADIO_CAPTURA is recorded once per occurrence. A second capture finds an
                    ' existing start item with code 5 and falls through to the isEquipe test.
                    InsereTempoRespostaComItens(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

                ElseIf isEquipe = ocorrencia.isEquipe.SIM Then

                    ' Fallback for team events that failed the earlier tests, such as a repeated
                    ' MEDICO_CAPTURA or RADIO_CAPTURA sent with isEquipe SIM. These are inserted
                    ' even when a matching start item already exists.
                    InsereTempoRespostaComItens(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

                End If

            End If

        ElseIf typeEventStartEnd = ocorrencia.typeEventStartEnd.FINALIZAR Or typeEventStartEnd = ocorrencia.typeEventStartEnd.CONCLUIR Then

            ' End path: the checks below are separate Ifs, not ElseIf, so one call can run several
            ' updates. For instance, ENVIADO_FILA with isEquipe SIM calls
            ' UpdateregistraTempoResposta twice. ENVIADO_FILA is applied only while no item of the
            ' occurrence has ended with that code.
            If descEvento = EventosTempo.ENVIADO_FILA And tempoRespostaReturnEventoFim(numeroOcorrencia, ocorrencia.EventosTempo.ENVIADO_FILA) = False Then

                UpdateregistraTempoResposta(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

            End If

            ' MEDICO_DECISAO and NULO are applied with no duplicate check.
            If descEvento = EventosTempo.MEDICO_DECISAO Or descEvento = EventosTempo.NULO Then

                UpdateregistraTempoResposta(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

            End If

            ' RADIO_ENVIA_RECURSO is applied only after a RADIO_CAPTURA start item exists for the
            ' occurrence. Without one, the call leaves the rows untouched unless isEquipe is SIM.
            If descEvento = EventosTempo.RADIO_ENVIA_RECURSO And tempoRespostaReturnEventoInicio(numeroOcorrencia, ocorrencia.EventosTempo.RADIO_CAPTURA) = True Then

                UpdateregistraTempoResposta(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

            End If

            ' Any team end event updates the rows, whatever its code, including codes no check
            ' above handles.
            If isEquipe = ocorrencia.isEquipe.SIM Then

                UpdateregistraTempoResposta(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

            End If

            ' TROTE goes to its own routine, which acts only for CONCLUIR. A FINALIZAR call with
            ' TROTE and isEquipe not SIM therefore changes nothing.
            If descEvento = EventosTempo.TROTE Then

                UpdateregistraTempoRespostaTrote(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

            End If

        End If


    End Sub


    ''' <summary>
    ''' Makes sure the occurrence has a TEMPO_RESPOSTA header, then always adds one item through
    ''' registraTempoRespostaItens. The header insert has to come first, because the item looks up
    ''' COD_TEMPO_RESP by occurrence and would get 0 without it.
    ''' </summary>
    Public Shared Sub InsereTempoRespostaComItens(ByVal numeroOcorrencia As Long?,
                                                     ByVal codUsuario As Integer?,
                                                     ByVal descEvento As Integer?,
                                                     ByVal dtEvento As Date,
                                                     ByVal isEquipe As Integer?,
                                                     ByVal typeEventStartEnd As Integer)

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        Dim tempoRespostaInicioFim As String = String.Empty
        Dim tempoItens As String = String.Empty
        Dim conn As SqlConnection
        Dim newItens = New StringBuilder
        ' tempoRespostaExists returns True only once an item is linked to the occurrence's header.
        ' This insert therefore runs whenever the occurrence has no items yet.
        If Not tempoRespostaExists(numeroOcorrencia) Then

            newItens.Append(" INSERT INTO TEMPO_RESPOSTA ")
            newItens.Append(" ( OCORRENCIA_ID ")

            ' The event date goes to DT_INICIO for a start event and to DT_FIM otherwise. The
            ' column list, the VALUES list and the parameters all use the same test, so they stay
            ' aligned.
            If typeEventStartEnd = ocorrencia.typeEventStartEnd.INICIAR Then
                newItens.Append(" ,DT_INICIO ")
            Else
                newItens.Append(" ,DT_FIM ")
            End If

            newItens.Append("  , FINALIZADO ")
            newItens.Append(vbTab & " , ATIVO ) ")
            newItens.Append("  VALUES ")
            newItens.Append("  ( @OCORRENCIA_ID ")

            If typeEventStartEnd = ocorrencia.typeEventStartEnd.INICIAR Then
                newItens.Append(" ,@DT_INICIO ")
            Else
                newItens.Append(" ,@DT_FIM ")
            End If

            newItens.Append(" ,  @FINALIZADO ")
            newItens.Append(" ,  @ATIVO ) ")

            conn = Conexao.AbreConexao()
            With New SqlClient.SqlCommand(newItens.ToString, conn)

                .CommandType = CommandType.Text
                .Parameters.Add("@OCORRENCIA_ID", SqlDbType.BigInt)
                .Parameters("@OCORRENCIA_ID").Value = numeroOcorrencia

                If typeEventStartEnd = ocorrencia.typeEventStartEnd.INICIAR Then
                    .Parameters.Add("@DT_INICIO", SqlDbType.DateTime)
                    .Parameters("@DT_INICIO").Value = dtEvento
                Else
                    .Parameters.Add("@DT_FIM", SqlDbType.DateTime)
                    .Parameters("@DT_FIM").Value = dtEvento
                End If

                ' A header created by a start event is open (FINALIZADO 0); one created by an end
                ' event is already finished (FINALIZADO 1).
                If typeEventStartEnd = ocorrencia.typeEventStartEnd.INICIAR Then
                    .Parameters.Add("@FINALIZADO", SqlDbType.Int)
                    .Parameters("@FINALIZADO").Value = 0
                Else
                    .Parameters.Add("@FINALIZADO", SqlDbType.Int)
                    .Parameters("@FINALIZADO").Value = 1
                End If

                ' ATIVO is 0 on both branches, since isGrau.INATIVO is 0; a grade is written only
                ' later, by CONCLUIR.
                If typeEventStartEnd = ocorrencia.typeEventStartEnd.INICIAR Then
                    .Parameters.Add("@ATIVO", SqlDbType.Int)
                    .Parameters("@ATIVO").Value = 0
                Else
                    .Parameters.Add("@ATIVO", SqlDbType.Int)
                    .Parameters("@ATIVO").Value = isGrau.INATIVO
                End If

                .ExecuteNonQuery()
                conn.Close()

            End With

        End If

        ' Runs whether or not a header was inserted, so each call adds exactly one item row.
        registraTempoRespostaItens(numeroOcorrencia, codUsuario, descEvento, dtEvento, isEquipe, typeEventStartEnd)

    End Sub

    ''' <summary>
    ''' Applies an end event to existing rows and does nothing when tempoRespostaExists is False.
    ''' CONCLUIR closes the header and then grades the ended items; FINALIZAR closes every open item
    ''' with this event, user and date. The Ifs all test the same typeEventStartEnd value, so only
    ''' one group of statements runs per call.
    ''' </summary>
    Public Shared Sub UpdateregistraTempoResposta(ByVal numeroOcorrencia As Long?,
                                                    ByVal codUsuario As Integer?,
                                                    ByVal descEvento As Integer?,
                                                    ByVal dtEvento As Date,
                                                    ByVal isEquipe As Integer?,
                                                    ByVal typeEventStartEnd As Integer)

        Dim strSql = New StringBuilder

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()

        Dim tempoRespostaInicioFim As String = String.Empty
        Dim tempoItens As String = String.Empty
        Dim conn As SqlConnection
        Dim tempoRespostaID As Integer = 0
        Dim maxTempoTempo As Integer = 0

        ' Looked up once and reused by every statement below; it is 0 when the occurrence has no
        ' header.
        tempoRespostaID = tempoRespostaIdReturn(numeroOcorrencia)
        If tempoRespostaExists(numeroOcorrencia) Then

            If typeEventStartEnd = ocorrencia.typeEventStartEnd.CONCLUIR Then

                strSql.Clear()

                ' FINALIZADO receives the numeric value of typeEventStartEnd.FINALIZAR (1) and
                ' ATIVO receives GRAU1 (1), whatever grade the items get afterwards.
                strSql.Append("  UPDATE TEMPO_RESPOSTA  ")
                strSql.Append("  SET ")
                strSql.Append("  DT_FIM = @DT_FIM ")
                strSql.Append("  ,FINALIZADO = @FINALIZADO ")
                strSql.Append("  ,ATIVO = @ATIVO ")
                strSql.Append(" WHERE COD_TEMPO_RESP = @COD_TEMPO_RESP ")


                conn = Conexao.AbreConexao()

                With New SqlClient.SqlCommand(strSql.ToString, conn)

                    .CommandType = CommandType.Text
                    .Parameters.Add("@DT_FIM", SqlDbType.DateTime)
                    .Parameters("@DT_FIM").Value = dtEvento
                    .Parameters.Add("@FINALIZADO", SqlDbType.Int)
                    .Parameters("@FINALIZADO").Value = ocorrencia.typeEventStartEnd.FINALIZAR
                    .Parameters.Add("@ATIVO", SqlDbType.Int)
                    .Parameters("@ATIVO").Value = isGrau.GRAU1
                    .Parameters.Add("@COD_TEMPO_RESP", SqlDbType.Int)
                    .Parameters("@COD_TEMPO_RESP").Value = tempoRespostaID
                    .ExecuteNonQuery()
                    conn.Close()

                End With

            End If

            If typeEventStartEnd = ocorrencia.typeEventStartEnd.CONCLUIR Then

                strSql.Clear()

                ' Grades only items that already have DT_FINAL_EVENTO. Open items keep ATIVO NULL
                ' and stay visible to FINALIZAR and to the trote lookup.
                strSql.Append("  UPDATE TEMPO_RESP_ITENS  ")
                strSql.Append("  SET ")
                strSql.Append(" ATIVO = @ATIVO ")
                strSql.Append(" WHERE COD_TEMPO_RESP = @COD_TEMPO_RESP  AND ")
                strSql.Append("  DT_FINAL_EVENTO IS NOT NULL ")

                ' conn was closed after the header update. The command is created on it and is
                ' given a newly opened connection before it runs.
                With New SqlClient.SqlCommand(strSql.ToString, conn)

                    .CommandType = CommandType.Text
                    .Parameters.Add("@COD_TEMPO_RESP", SqlDbType.Int)
                    .Parameters("@COD_TEMPO_RESP").Value = tempoRespostaID

                    ' The grade comes from the highest end-event code of the header: 6 or less
                    ' gives GRAU1, 7 or 8 gives GRAU2, and above 8 gives GRAU3. For example, items
                    ' ended with RADIO_ENVIA_RECURSO (6) and EQUIPE_SAI_BASE (7) give a maximum of
                    ' 7 and GRAU2. With no ended item the maximum is 0 and the grade is GRAU1.
                    maxTempoTempo = tempoRespostaTempoMax(tempoRespostaID)
                    If maxTempoTempo <= 6 Then
                        .Parameters.Add("@ATIVO", SqlDbType.Int)
                        .Parameters("@ATIVO").Value = isGrau.GRAU1
                    ElseIf maxTempoTempo <= 8 Then
                        .Parameters.Add("@ATIVO", SqlDbType.Int)
                        .Parameters("@ATIVO").Value = isGrau.GRAU2
                    ElseIf maxTempoTempo > 8 Then
                        .Parameters.Add("@ATIVO", SqlDbType.Int)
                        .Parameters("@ATIVO").Value = isGrau.GRAU3
                    End If

                    conn = Conexao.AbreConexao()

                    .Connection = conn
                    .ExecuteNonQuery()
                    conn.Close()

                End With

            End If

            If typeEventStartEnd = ocorrencia.typeEventStartEnd.FINALIZAR Then

                strSql.Clear()
                ' FINALIZAR closes all open items of the header at once. Rows with no end date and
                ' ATIVO NULL receive this event, user and date, plus ATIVO 0. Setting ATIVO to 0
                ' keeps a later FINALIZAR from overwriting them.
                strSql.Append("  UPDATE TEMPO_RESP_ITENS  ")
                strSql.Append("  SET ")
                strSql.Append("  COD_EVENTO_FIM = @COD_EVENTO_FIM ")
                strSql.Append("  ,COD_USUARIO_FIM = @COD_USUARIO_FIM ")
                strSql.Append("  ,DT_FINAL_EVENTO = @DT_FINAL_EVENTO")
                strSql.Append("  ,ATIVO = @ATIVO ")
                strSql.Append(" WHERE COD_TEMPO_RESP = @COD_TEMPO_RESP AND DT_FINAL_EVENTO IS NULL")
                strSql.Append(" AND ATIVO IS NULL ")

                ' When CONCLUIR did not run, conn is still Nothing here. The command is built
                ' without a connection, and the one opened below is attached before executing.
                With New SqlClient.SqlCommand(strSql.ToString, conn)

                    .CommandType = CommandType.Text
                    .Parameters.Add("@COD_EVENTO_FIM", SqlDbType.Int)
                    .Parameters("@COD_EVENTO_FIM").Value = descEvento
                    .Parameters.Add("@COD_USUARIO_FIM", SqlDbType.Int)
                    .Parameters("@COD_USUARIO_FIM").Value = codUsuario
                    .Parameters.Add("@DT_FINAL_EVENTO", SqlDbType.DateTime)
                    .Parameters("@DT_FINAL_EVENTO").Value = dtEvento
                    .Parameters.Add("@COD_TEMPO_RESP", SqlDbType.Int)
                    .Parameters("@COD_TEMPO_RESP").Value = tempoRespostaID
                    .Parameters.Add("@ATIVO", SqlDbType.Int)
                    .Parameters("@ATIVO").Value = isGrau.INATIVO

                    conn = Conexao.AbreConexao()

                    .Connection = conn
                    .ExecuteNonQuery()
                    conn.Close()

                End With

            End If

        End If

    End Sub

    ''' <summary>
    ''' Concludes an occurrence marked as TROTE in three steps: it closes the header, stamps the end
    ''' event on one item, and grades every item. It runs only for CONCLUIR and only when
    ''' tempoRespostaExists is True.
    ''' </summary>
    Public Shared Sub UpdateregistraTempoRespostaTrote(ByVal numeroOcorrencia As Long?,
                                                        ByVal codUsuario As Integer?,
                                                        ByVal descEvento As Integer?,
                                                        ByVal dtEvento As Date,
                                                        ByVal isEquipe As Integer?,
                                                        ByVal typeEventStartEnd As Integer)

        Dim strSql = New StringBuilder
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        Dim tempoRespostaInicioFim As String = String.Empty
        Dim tempoItens As String = String.Empty
        Dim conn As SqlConnection
        Dim tempoRespostaID As Integer = 0
        Dim maxTempoTempo As Integer = 0
        Dim tempoTempoITENS As Integer = 0
        Dim tempoTempoITENSNOTNULL As Integer = 0

        tempoRespostaID = tempoRespostaIdReturn(numeroOcorrencia)
        Dim possuiLinha As Boolean
        possuiLinha = tempoRespostaExists(numeroOcorrencia)
        ' The open item is looked up before any update. It is the first candidate: an item with a
        ' start event, no end event and ATIVO NULL. When several such items exist, the TOP 1 query
        ' has no ORDER BY, so the server decides which one comes back.
        tempoTempoITENS = tempoRespostaTempoTroteEventoFimNullID(tempoRespostaID)

        If possuiLinha AndAlso typeEventStartEnd = ocorrencia.typeEventStartEnd.CONCLUIR Then

            strSql.Clear()

            ' Same header close as the CONCLUIR branch of UpdateregistraTempoResposta: end date,
            ' FINALIZADO 1 and ATIVO GRAU1.
            strSql.Append("  UPDATE TEMPO_RESPOSTA  ")
            strSql.Append("  SET ")
            strSql.Append("   DT_FIM = @DT_FIM ")
            strSql.Append("  ,FINALIZADO = @FINALIZADO ")
            strSql.Append("  ,ATIVO = @ATIVO ")
            strSql.Append(" WHERE COD_TEMPO_RESP = @COD_TEMPO_RESP ")

            conn = Conexao.AbreConexao()

            With New SqlClient.SqlCommand(strSql.ToString, conn)

                .CommandType = CommandType.Text
                .Parameters.Add("@DT_FIM", SqlDbType.DateTime)
                .Parameters("@DT_FIM").Value = dtEvento
                .Parameters.Add("@FINALIZADO", SqlDbType.Int)
                .Parameters("@FINALIZADO").Value = ocorrencia.typeEventStartEnd.FINALIZAR
                .Parameters.Add("@ATIVO", SqlDbType.Int)
                .Parameters("@ATIVO").Value = isGrau.GRAU1
                .Parameters.Add("@COD_TEMPO_RESP", SqlDbType.Int)
                .Parameters("@COD_TEMPO_RESP").Value = tempoRespostaID
                .ExecuteNonQuery()
                conn.Close()

            End With

            strSql.Clear()

            ' Only one item is updated, chosen by its COD_TEMP_RESP_ITEM rather than by header.
            strSql.Append("  UPDATE TEMPO_RESP_ITENS  ")
            strSql.Append("  SET ")
            strSql.Append("  COD_EVENTO_FIM = @COD_EVENTO_FIM ")
            strSql.Append("  ,COD_USUARIO_FIM = @COD_USUARIO_FIM ")
            strSql.Append("  ,DT_FINAL_EVENTO = @DT_FINAL_EVENTO ")
            strSql.Append("  WHERE  ")
            strSql.Append("  COD_TEMP_RESP_ITEM = @COD_TEMP_RESP_ITEM_MAX ")

            conn = Conexao.AbreConexao()

            With New SqlClient.SqlCommand(strSql.ToString, conn)

                .CommandType = CommandType.Text

                ' Without an open item, the fallback is the item whose end code equals the
                ' header's highest end code. If neither query finds a row, the id stays 0.
                If tempoTempoITENS <> 0 Then
                    .Parameters.Add("@COD_TEMP_RESP_ITEM_MAX", SqlDbType.Int)
                    .Parameters("@COD_TEMP_RESP_ITEM_MAX").Value = tempoTempoITENS
                Else
                    tempoTempoITENSNOTNULL = tempoRespostaTempoTroteEventoFimNOTNullID(tempoRespostaID)
                    .Parameters.Add("@COD_TEMP_RESP_ITEM_MAX", SqlDbType.Int)
                    .Parameters("@COD_TEMP_RESP_ITEM_MAX").Value = tempoTempoITENSNOTNULL
                End If

                .Parameters.Add("@COD_EVENTO_FIM", SqlDbType.Int)
                .Parameters("@COD_EVENTO_FIM").Value = descEvento
                .Parameters.Add("@COD_USUARIO_FIM", SqlDbType.Int)
                .Parameters("@COD_USUARIO_FIM").Value = codUsuario
                .Parameters.Add("@DT_FINAL_EVENTO", SqlDbType.DateTime)
                .Parameters("@DT_FINAL_EVENTO").Value = dtEvento

                .ExecuteNonQuery()
                conn.Close()

            End With

            strSql.Clear()
            ' Unlike UpdateregistraTempoResposta, this grades every item of the header, ended or
            ' not.
            strSql.Append("  UPDATE TEMPO_RESP_ITENS  ")
            strSql.Append("  SET ")
            strSql.Append(" ATIVO = @ATIVO ")
            strSql.Append(" WHERE COD_TEMPO_RESP = @COD_TEMPO_RESP ")

            conn = Conexao.AbreConexao()

            With New SqlClient.SqlCommand(strSql.ToString, conn)

                .CommandType = CommandType.Text
                .Parameters.Add("@COD_TEMPO_RESP", SqlDbType.Int)
                .Parameters("@COD_TEMPO_RESP").Value = tempoRespostaID

                ' Read after the item update. When that update matched a row, its end code is now
                ' TROTE (12), so the maximum is at least 12 and the grade is GRAU3. A lower grade
                ' comes out only when no item was stamped; for example, a highest end code of 4
                ' then gives GRAU1.
                maxTempoTempo = tempoRespostaTempoMax(tempoRespostaID)
                If maxTempoTempo <= 6 Then
                    .Parameters.Add("@ATIVO", SqlDbType.Int)
                    .Parameters("@ATIVO").Value = isGrau.GRAU1
                ElseIf maxTempoTempo <= 8 Then
                    .Parameters.Add("@ATIVO", SqlDbType.Int)
                    .Parameters("@ATIVO").Value = isGrau.GRAU2
                ElseIf maxTempoTempo > 8 Then
                    .Parameters.Add("@ATIVO", SqlDbType.Int)
                    .Parameters("@ATIVO").Value = isGrau.GRAU3
                End If

                .ExecuteNonQuery()
                conn.Close()

            End With

        End If


    End Sub

#Region " Obtem Tempos de Resposta "

    ''' <summary>
    ''' Resolves the user id to OperadorApelido with UsuarioSelecionaID, then looks the operator up
    ''' by that apelido with UsuarioSeleciona and checks ProfisionalTP. Only the text MEDICO counts.
    ''' Both steps read Rows(0), so a table with no rows throws instead of returning False.
    ''' </summary>
    Public Shared Function isMedico(ByVal codUsuario As Integer) As Boolean

        Dim strSql = New StringBuilder

        Dim strApelido As String
        Dim ehMedico As Boolean = False

        Dim dtt As DataTable = usuario_seleciona.UsuarioSelecionaID(codUsuario)
        strApelido = dtt.Rows(0)("OperadorApelido").ToString
        dtt.Clear()

        Dim dt As DataTable = usuario_seleciona.UsuarioSeleciona(strApelido)
        If dt.Rows(0)("ProfisionalTP").ToString = "MEDICO" Then
            ehMedico = True
        End If
        dt.Clear()

        Return ehMedico

    End Function

    ''' <summary>
    ''' Inserts one TEMPO_RESP_ITENS row for the occurrence's header, filling either the start
    ''' columns or the end columns depending on startEndType. Every column, value and parameter
    ''' choice uses the same test, so a Nothing startEndType consistently takes the end columns. The
    ''' item is always inserted with ATIVO NULL, which marks it as open for
    ''' UpdateregistraTempoResposta and tempoRespostaTempoTroteEventoFimNullID.
    ''' </summary>
    Public Shared Sub registraTempoRespostaItens(ByVal numeroocorrencia As Long?,
                                           ByVal codUsuario As Integer?,
                                           ByVal descEvento As Integer?,
                                           ByVal dtEvento As Date,
                                           ByVal isEquipe As Integer?,
                                           ByVal startEndType As Integer?)


        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()

        Dim codTempoResp As String = String.Empty
        Dim tempoResp As String = String.Empty
        Dim conn As SqlConnection
        Dim tempoRespostaID As Integer = 0
        Dim maxTempoTempo As Integer = 0
        Dim strSql = New StringBuilder
        maxTempoTempo = tempoRespostaTempoMax(tempoRespostaIdReturn(numeroocorrencia))

        strSql.Append(" INSERT INTO [TEMPO_RESP_ITENS] ( ")
        If startEndType = ocorrencia.typeEventStartEnd.INICIAR Then
            strSql.Append(" COD_EVENTO_INICIO ")
        Else
            strSql.Append(" COD_EVENTO_FIM ")
        End If

        If startEndType = ocorrencia.typeEventStartEnd.INICIAR Then
            strSql.Append(" ,COD_USUARIO_INICIO ")
        Else
            strSql.Append(" ,COD_USUARIO_FIM ")
        End If

        If startEndType = ocorrencia.typeEventStartEnd.INICIAR Then
            strSql.Append(" ,DT_INICIO_EVENTO ")
        Else
            strSql.Append(" ,DT_FINAL_EVENTO ")
        End If

        strSql.Append(" ,COD_TEMPO_RESP , COD_EQUIPE, ATIVO )")
        strSql.Append("  VALUES ( ")
        If startEndType = ocorrencia.typeEventStartEnd.INICIAR Then
            strSql.Append(" @COD_EVENTO_INICIO ")
        Else
            strSql.Append(" @COD_EVENTO_FIM ")
        End If

        If startEndType = ocorrencia.typeEventStartEnd.INICIAR Then
            strSql.Append(" ,@COD_USUARIO_INICIO ")
        Else
            strSql.Append(" ,@COD_USUARIO_FIM ")
        End If

        If startEndType = ocorrencia.typeEventStartEnd.INICIAR Then
            strSql.Append(" ,@DT_INICIO_EVENTO ")
        Else
            strSql.Append(" ,@DT_FINAL_EVENTO ")
        End If
        strSql.Append(" ,@COD_TEMPO_RESP , @COD_EQUIPE, @ATIVO )")

        conn = Conexao.AbreConexao()

        With New SqlClient.SqlCommand(strSql.ToString, conn)

            .CommandType = CommandType.Text
            If startEndType = ocorrencia.typeEventStartEnd.INICIAR Then
                .Parameters.Add("@COD_EVENTO_INICIO", SqlDbType.Int)
                .Parameters("@COD_EVENTO_INICIO").Value = descEvento
            Else
                .Parameters.Add("@COD_EVENTO_FIM", SqlDbType.Int)
                .Parameters("@COD_EVENTO_FIM").Value = descEvento
            End If

            If startEndType = ocorrencia.typeEventStartEnd.INICIAR Then
                .Parameters.Add("@COD_USUARIO_INICIO", SqlDbType.Int)
                .Parameters("@COD_USUARIO_INICIO").Value = codUsuario
            Else
                .Parameters.Add("@COD_USUARIO_FIM", SqlDbType.Int)
                .Parameters("@COD_USUARIO_FIM").Value = codUsuario
            End If


            If startEndType = ocorrencia.typeEventStartEnd.INICIAR Then
                .Parameters.Add("@DT_INICIO_EVENTO", SqlDbType.DateTime)
                .Parameters("@DT_INICIO_EVENTO").Value = dtEvento
            Else
                .Parameters.Add("@DT_FINAL_EVENTO", SqlDbType.DateTime)
                .Parameters("@DT_FINAL_EVENTO").Value = dtEvento
            End If


            ' The header id is read here; it is 0 when the occurrence has no TEMPO_RESPOSTA row,
            ' and the item is then linked to id 0.
            tempoRespostaID = tempoRespostaIdReturn(numeroocorrencia)
            .Parameters.Add("@COD_TEMPO_RESP", SqlDbType.Int)
            .Parameters("@COD_TEMPO_RESP").Value = tempoRespostaID
            .Parameters.Add("@COD_EQUIPE", SqlDbType.Int)
            ' COD_EQUIPE stores the isEquipe argument as given.
            .Parameters("@COD_EQUIPE").Value = isEquipe


            .Parameters.Add("@ATIVO", SqlDbType.Int)
            ' NULL ATIVO is the open marker; FINALIZAR later sets it to 0 and CONCLUIR sets a
            ' grade.
            .Parameters("@ATIVO").Value = DBNull.Value
            .ExecuteNonQuery()
            conn.Close()

        End With


    End Sub


    ''' <summary>
    ''' QUANDO O USUARIO RETORNA UMA OCORRENCIA PARA O TEMPO DE RESPOSTA ELE PRECISA ENCERRA-LO CORRETAMENTE
    ''' </summary>
    ''' <param name="Ocorrencia"></param>
    ''' <param name="codUsuario"></param>
    ''' <param name="descEventoInicio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function verificaTempoResposta(ByVal Ocorrencia As Long?,
                                                 ByVal codUsuario As Integer?,
                                                 ByVal descEventoInicio As Integer?) As SqlDataReader

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()

        Dim tempoRespostaID As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim conn As SqlConnection


        ' Returns one row per item of any header for this occurrence whose DT_FIM is still NULL.
        ' An open header with three items therefore yields three equal COD_TEMPO_RESP rows. The
        ' inner join means a header without items is not returned.
        strSQL = " SELECT  TEMPO_RESPOSTA.COD_TEMPO_RESP   " & _
                 "FROM    TEMPO_RESP_ITENS INNER JOIN  " & _
                 "TEMPO_RESPOSTA ON TEMPO_RESP_ITENS.COD_TEMPO_RESP = TEMPO_RESPOSTA.COD_TEMPO_RESP  " & _
                 "WHERE OCORRENCIA_ID = @OCORRENCIA_ID  AND " & _
                 "DT_FIM IS NULL "
        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSQL, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@OCORRENCIA_ID", SqlDbType.BigInt)
            .Parameters("@OCORRENCIA_ID").Value = Ocorrencia
            ' The reader is returned open with CloseConnection. The caller must close it, and
            ' closing it also closes the connection opened here.
            Return .ExecuteReader(CommandBehavior.CloseConnection)
        End With

    End Function

    ''' <summary>
    ''' True when the occurrence has a TEMPO_RESPOSTA header with at least one item; because of the
    ''' inner join, a header alone counts as absent.
    ''' </summary>
    Public Shared Function tempoRespostaExists(ByVal Ocorrencia As Long) As Boolean

        Dim cmd = Acesso_Dados.CreateCommand()
        Dim conn As SqlConnection
        Dim result As Boolean = False
        Dim strSql = New StringBuilder
        strSql.Clear()
        strSql.Append(" SELECT  TEMPO_RESPOSTA.OCORRENCIA_ID ")
        strSql.Append(" FROM    TEMPO_RESP_ITENS INNER JOIN TEMPO_RESPOSTA ON TEMPO_RESP_ITENS.COD_TEMPO_RESP = TEMPO_RESPOSTA.COD_TEMPO_RESP")
        strSql.Append(" WHERE TEMPO_RESPOSTA.OCORRENCIA_ID = @OCORRENCIA_ID ")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@OCORRENCIA_ID", SqlDbType.BigInt)
            .Parameters("@OCORRENCIA_ID").Value = Ocorrencia
            ' Only whether any row exists matters; the rows themselves are not read.
            If .ExecuteReader().HasRows Then
                result = True
            End If

            conn.Close()
        End With
        Return result
    End Function

    ''' <summary>
    ''' True when any item of the occurrence ended with codEvento. registraTempoResposta uses it as
    ''' a once-only guard for ENVIADO_FILA. TOP 1 merely limits the result, since HasRows is the
    ''' only output.
    ''' </summary>
    Public Shared Function tempoRespostaReturnEventoFim(ByVal Ocorrencia As Long, ByVal codEvento As Integer) As Boolean

        Dim cmd = Acesso_Dados.CreateCommand()
        Dim conn As SqlConnection
        Dim result As Boolean = False
        Dim strSql = New StringBuilder
        strSql.Clear()
        strSql.Append(" SELECT  TOP 1(TEMPO_RESP_ITENS.COD_EVENTO_FIM) ")
        strSql.Append(" FROM    TEMPO_RESP_ITENS INNER JOIN TEMPO_RESPOSTA ON TEMPO_RESP_ITENS.COD_TEMPO_RESP = TEMPO_RESPOSTA.COD_TEMPO_RESP")
        strSql.Append(" WHERE   TEMPO_RESPOSTA.OCORRENCIA_ID =  @OCORRENCIA_ID ")
        strSql.Append(" AND TEMPO_RESP_ITENS.COD_EVENTO_FIM = @COD_EVENTO_FIM ")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@OCORRENCIA_ID", SqlDbType.BigInt)
            .Parameters("@OCORRENCIA_ID").Value = Ocorrencia
            .Parameters.Add("@COD_EVENTO_FIM", SqlDbType.Int)
            .Parameters("@COD_EVENTO_FIM").Value = codEvento

            If .ExecuteReader().HasRows Then
                result = True
            End If

            conn.Close()
            Return result

        End With

    End Function

    ''' <summary>
    ''' Same test on COD_EVENTO_INICIO. The start path uses it so that MEDICO_CAPTURA and
    ''' RADIO_CAPTURA are stored once per occurrence. The end path uses it to require a
    ''' RADIO_CAPTURA before RADIO_ENVIA_RECURSO.
    ''' </summary>
    Public Shared Function tempoRespostaReturnEventoInicio(ByVal Ocorrencia As Long, ByVal codEvento As Integer) As Boolean

        Dim cmd = Acesso_Dados.CreateCommand()
        Dim conn As SqlConnection
        Dim result As Boolean = False
        Dim strSql = New StringBuilder
        strSql.Clear()
        strSql.Append(" SELECT  TOP 1(TEMPO_RESP_ITENS.COD_EVENTO_INICIO) ")
        strSql.Append(" FROM    TEMPO_RESP_ITENS INNER JOIN TEMPO_RESPOSTA ON TEMPO_RESP_ITENS.COD_TEMPO_RESP = TEMPO_RESPOSTA.COD_TEMPO_RESP")
        strSql.Append(" WHERE   TEMPO_RESPOSTA.OCORRENCIA_ID =  @OCORRENCIA_ID ")
        strSql.Append(" AND TEMPO_RESP_ITENS.COD_EVENTO_INICIO = @COD_EVENTO_INICIO ")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text

            .Parameters.Add("@OCORRENCIA_ID", SqlDbType.BigInt)
            .Parameters("@OCORRENCIA_ID").Value = Ocorrencia

            .Parameters.Add("@COD_EVENTO_INICIO", SqlDbType.Int)
            .Parameters("@COD_EVENTO_INICIO").Value = codEvento

            If .ExecuteReader().HasRows Then
                result = True
            End If

            conn.Close()
            Return result

        End With

    End Function


    ''' <summary>
    ''' Whatever the alias says, this returns the highest COD_EVENTO_FIM among the items of the
    ''' given header id, and the callers turn that into a grade. MAX always yields one row; when no
    ''' item has ended it is NULL, its text is empty, and the result stays 0. For example, end codes
    ''' 2, 4 and 9 return 9.
    ''' </summary>
    Public Shared Function tempoRespostaTempoMax(ByVal codtempRespMax As Integer) As Integer

        Dim cmd = Acesso_Dados.CreateCommand()
        Dim codTempoResp As String = String.Empty
        Dim conn As SqlConnection
        Dim SqlReader As SqlDataReader
        Dim strSql = New StringBuilder
        Dim result As Integer = 0
        strSql.Clear()
        strSql.Append(" Select MAX(COD_EVENTO_FIM) AS COD_TEMPO_RESP  ")
        strSql.Append(" FROM    TEMPO_RESP_ITENS   ")
        strSql.Append(" WHERE  COD_TEMPO_RESP = @CODTEMPRESPMAX  ")


        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@CODTEMPRESPMAX", SqlDbType.Int)
            .Parameters("@CODTEMPRESPMAX").Value = codtempRespMax
            SqlReader = .ExecuteReader()
            If SqlReader.HasRows Then
                SqlReader.Read()

                If SqlReader.Item("COD_TEMPO_RESP").ToString.Trim <> "" Then
                    result = CUInt(SqlReader.Item("COD_TEMPO_RESP").ToString)
                End If

            End If
        End With

        conn.Close()

        Return result


    End Function

    ''' <summary>
    ''' Returns the id of one open item of the header: a start event, no end event and ATIVO NULL,
    ''' which is the state registraTempoRespostaItens leaves a start item in. A result of 0 means
    ''' there is none, and UpdateregistraTempoRespostaTrote then falls back to
    ''' tempoRespostaTempoTroteEventoFimNOTNullID.
    ''' </summary>
    Public Shared Function tempoRespostaTempoTroteEventoFimNullID(ByVal codtempRespMax As Integer) As Integer


        Dim cmd = Acesso_Dados.CreateCommand()
        Dim codTempoResp As String = String.Empty
        Dim conn As SqlConnection
        Dim SqlReader As SqlDataReader
        Dim strSql = New StringBuilder
        Dim result As Integer = 0
        strSql.Clear()
        strSql.Append(" Select  TOP 1 COD_TEMP_RESP_ITEM ")
        strSql.Append(" FROM    TEMPO_RESP_ITENS   ")
        strSql.Append(" WHERE  COD_TEMPO_RESP = @CODTEMPRESPMAX AND ATIVO IS NULL AND COD_EVENTO_FIM IS NULL ")
        strSql.Append(" AND  COD_EVENTO_INICIO IS NOT NULL ")


        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@CODTEMPRESPMAX", SqlDbType.Int)
            .Parameters("@CODTEMPRESPMAX").Value = codtempRespMax
            SqlReader = .ExecuteReader()
            If SqlReader.HasRows Then
                SqlReader.Read()
                If SqlReader.Item("COD_TEMP_RESP_ITEM").ToString.Trim <> "" Then
                    result = CUInt(SqlReader.Item("COD_TEMP_RESP_ITEM").ToString)
                End If
            End If
        End With

        conn.Close()

        Return result


    End Function

    ''' <summary>
    ''' Returns the id of an item whose end code equals the highest end code of the header; the
    ''' subquery computes that maximum over the same header. When several items share the maximum,
    ''' the first row read is used. When no item has ended, the comparison with NULL matches nothing
    ''' and 0 is returned.
    ''' </summary>
    Public Shared Function tempoRespostaTempoTroteEventoFimNOTNullID(ByVal codtempRespMax As Integer) As Integer

        Dim cmd = Acesso_Dados.CreateCommand()
        Dim codTempoResp As String = String.Empty
        Dim conn As SqlConnection
        Dim SqlReader As SqlDataReader
        Dim strSql = New StringBuilder
        Dim result As Integer = 0

        strSql.Clear()
        strSql.Append(" SELECT COD_TEMP_RESP_ITEM ")
        strSql.Append(" FROM TEMPO_RESP_ITENS ")
        strSql.Append(" WHERE COD_TEMPO_RESP = @CODTEMPRESPMAX ")
        strSql.Append(" AND COD_EVENTO_FIM  = (SELECT MAX(COD_EVENTO_FIM) FROM TEMPO_RESP_ITENS  WHERE COD_TEMPO_RESP =  @CODTEMPRESPMAX )")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@CODTEMPRESPMAX", SqlDbType.Int)
            .Parameters("@CODTEMPRESPMAX").Value = codtempRespMax
            SqlReader = .ExecuteReader()
            If SqlReader.HasRows Then
                SqlReader.Read()
                If SqlReader.Item("COD_TEMP_RESP_ITEM").ToString.Trim <> "" Then
                    result = CUInt(SqlReader.Item("COD_TEMP_RESP_ITEM").ToString)
                End If
            End If
        End With

        conn.Close()

        Return result


    End Function


    ''' <summary>
    ''' Maps an occurrence id to its COD_TEMPO_RESP, or 0 when no header exists. If several header
    ''' rows share the occurrence id, the first row the server returns is used. Every response-time
    ''' method goes through this before touching items.
    ''' </summary>
    Public Shared Function tempoRespostaIdReturn(ByVal Ocorrencia As Long) As Integer


        Dim cmd = Acesso_Dados.CreateCommand()
        Dim conn As SqlConnection
        Dim SqlReader As SqlDataReader
        Dim strSql = New StringBuilder
        Dim result As Integer = 0
        strSql.Clear()
        strSql.Append(" SELECT  TEMPO_RESPOSTA.COD_TEMPO_RESP  ")
        strSql.Append(" FROM   TEMPO_RESPOSTA ")
        strSql.Append(" WHERE OCORRENCIA_ID = @OCORRENCIA_ID  ")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@OCORRENCIA_ID", SqlDbType.BigInt)
            .Parameters("@OCORRENCIA_ID").Value = Ocorrencia
            SqlReader = .ExecuteReader()
            If SqlReader.HasRows Then
                SqlReader.Read()
                result = CUInt(SqlReader.Item("COD_TEMPO_RESP").ToString)
            End If
        End With

        conn.Close()

        Return result

    End Function

#End Region


    ''' <summary>
    ''' Builds the occurrence number as yyMMdd followed by a four-digit daily counter, ten
    ''' characters in all. The counter lives in ParametrosGerais.OcorrenciaID and is moved on here
    ''' before the number is returned.
    ''' </summary>
    Public Shared Function GeraNumeroOcoUsuarioLogEntrada() As String 'Gerar o numero da Ocorrencia

        Dim NumeroOco As String
        ' Must run before the counter is read. If the last occurrence is from an earlier day, the
        ' counter is set to 0, so the first number of a new day ends in 0001.
        VerificaDataZeraOcorrencia()
        Dim sqlCmd As DbCommand = Acesso_Dados.CreateCommand()

        sqlCmd.CommandText = "Select OcorrenciaID From ParametrosGerais (nolock)"
        Dim dt As DataTable = Acesso_Dados.ExecuteReader(sqlCmd)
        Dim NumeroOcoant As String = dt.Rows(0)("OcorrenciaID")
        NumeroOco = ""
        ' The stored counter plus one is padded on the left with zeros and cut to its last four
        ' characters, so a stored 41 gives 0042. A counter above 9999 keeps only its last four
        ' digits.
        NumeroOco = Right("0000" & (Convert.ToInt64(NumeroOcoant) + 1).ToString, 4)
        ' Only the number that was read is moved on; when another request took it first, no row
        ' changes and the number is generated again.
        sqlCmd.CommandText = " Update  ParametrosGerais Set OcorrenciaID =" & (Convert.ToInt64(NumeroOcoant) + 1).ToString & " WHERE OcorrenciaID = @anterior"
        sqlCmd.Parameters.Add(New SqlParameter("@anterior", NumeroOcoant))
        If Acesso_Dados.ExecuteNoneQuery(sqlCmd) = 0 Then Return GeraNumeroOcoUsuarioLogEntrada()
        'Gerar o numero da Ocorrencia
        Dim sAno As String = Mid(Year(Now), 3, 4)  'ano
        Dim sMes As String = Right("00" & Month(Now), 2)  'mes
        Dim sDia As String = Right("00" & Day(Now), 2)  'Dia
        'Numero da Ocorrencia

        Return (sAno + sMes + sDia + NumeroOco)

    End Function

    ''' <summary>
    ''' Compares the date part of the newest Ocorrencia.DtHr with today and resets the daily counter
    ''' through ZerarOcorrencias when that occurrence is from an earlier day. An empty Ocorrencia
    ''' table leaves the counter as it is. Reg_Ocorrencia is what writes DtHr, so the reset follows
    ''' the occurrences actually saved.
    ''' </summary>
    Public Shared Sub VerificaDataZeraOcorrencia()
        Dim cmd As SqlCommand
        Dim conn As SqlConnection
        Dim dr As SqlDataReader
        Dim strSql As New StringBuilder
        Dim dt As New DataTable
        Dim dtHr_last_ocorrencia As Date
        Dim data_hoje As Date = DateTime.Now

        strSql.AppendLine("SELECT TOP 1 OcorrenciaID")
        strSql.AppendLine(",DtHr")
        strSql.AppendLine("FROM Ocorrencia")
        strSql.AppendLine("ORDER BY DtHr DESC")

        conn = Conexao.AbreConexao()
        cmd = New SqlCommand(strSql.ToString(), conn)
        cmd.CommandType = CommandType.Text

        Try
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            If dr.HasRows Then
                dt.Load(dr)
                dtHr_last_ocorrencia = dt.Rows(0)("DtHr")

                ' Only calendar dates are compared: an occurrence at 23:59 the previous day
                ' triggers the reset, and one from earlier today does not.
                If dtHr_last_ocorrencia.Date < data_hoje.Date Then
                    ZerarOcorrencias()
                End If

            End If

        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets OcorrenciaID to 0 in every row of ParametrosGerais, since the UPDATE has no WHERE.
    ''' GeraNumeroOcoUsuarioLogEntrada reads the first row afterwards.
    ''' </summary>
    Public Shared Function ZerarOcorrencias() As Boolean
        Dim cmd As SqlCommand
        Dim conn As SqlConnection
        Dim strSql As New StringBuilder

        strSql.AppendLine("UPDATE ParametrosGerais")
        strSql.AppendLine("SET OcorrenciaID = 0")

        conn = Conexao.AbreConexao()
        cmd = New SqlCommand(strSql.ToString(), conn)
        cmd.CommandType = CommandType.Text

        Try
            ' The UPDATE is sent with ExecuteReader and CloseConnection; the Finally block closes
            ' and disposes the connection in either outcome.
            cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Function
    Public Shared Sub Risco_COD(ByVal usuarioID As String, ByVal OcorrenciaID As String) 'Incluir Ocorrencia
        Dim sqlCmd As DbCommand
        'seleciona se o usario logado é um médico
        sqlCmd = Acesso_Dados.CreateCommand()
        sqlCmd.CommandText = "Select ProfisionalTP from OperadoresDados (nolock) Where  OperadorID = @usuarioID"
        sqlCmd.Parameters.Add(New SqlParameter("@usuarioID", usuarioID))

        If Acesso_Dados.ExecuteReader(sqlCmd).Rows(0)("ProfisionalTP") = "MEDICO" Then
            'ao selecionar um médido, muda o risco apra 0(para não ser exibido na lista e depois ser retirado no tempo de forma automática
            sqlCmd.CommandText = "UPDATE OCORRENCIA SET RISCOCOD='0' WHERE OCORRENCIAID=@OcorrenciaID"
            sqlCmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
            Acesso_Dados.ExecuteNoneQuery(sqlCmd)
        End If
    End Sub

    ''' <summary>
    ''' Creates the Ocorrencia row for a new number. It writes fixed LigacaoTPID, RiscoCOD,
    ''' Risco_Comprovado and EXPIRADO values, and the same current time in both DtHr and RegistroDT.
    ''' DtHr is the column VerificaDataZeraOcorrencia reads to decide on the daily reset.
    ''' OcorrenciaID arrives as text and is converted when the BigInt parameter is sent.
    ''' </summary>
    Public Shared Sub Reg_Ocorrencia(ByVal OcorrenciaID As String, ByVal telefoneDDD As String, ByVal telefoneNM As String) 'Incluir Ocorrencia

        Dim strSql As New StringBuilder
        Dim DataHora As DateTime = DateTime.Now
        Dim conn As SqlConnection

        strSql.AppendLine("Insert into Ocorrencia (OcorrenciaID, TelefoneDDD, TelefoneNM,  LigacaoTPID, RiscoCOD, DtHr, RegistroDT, Risco_Comprovado, EXPIRADO) ")
        strSql.AppendLine("VALUES (")
        strSql.AppendLine("@OcorrenciaID,")
        strSql.AppendLine("@telefoneDDD,")
        strSql.AppendLine("@telefoneNM,")
        strSql.AppendLine("11,") 'ligacaotpID = 11  OCORRENCIAID CRIADA
        strSql.AppendLine("90,")
        strSql.AppendLine("@DataHora,")
        strSql.AppendLine("@regDt,")
        strSql.AppendLine("90,")
        strSql.AppendLine("0")
        strSql.AppendLine(")")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)

            .CommandType = CommandType.Text
            .Parameters.Add("@OcorrenciaID", SqlDbType.BigInt).Value = OcorrenciaID
            .Parameters.Add("@TelefoneDDD", SqlDbType.VarChar).Value = telefoneDDD
            .Parameters.Add("@TelefoneNM", SqlDbType.VarChar).Value = telefoneNM
            .Parameters.Add("@DataHora", SqlDbType.DateTime).Value = DataHora
            .Parameters.Add("@regDt", SqlDbType.DateTime).Value = DataHora

            Try

                ' An INSERT sent through ExecuteReader with CloseConnection; the Finally block
                ' still closes and disposes the connection when it throws.
                .ExecuteReader(CommandBehavior.CloseConnection)

            Catch ex As Exception
                Throw ex

            Finally

                conn.Close()
                conn.Dispose()

            End Try

        End With

    End Sub

    ''' <summary>
    ''' Creates the Solicitante row for the occurrence with only its id and time.
    ''' Atualiza_Endereco_Solicitante later fills it by OcorrenciaID, so this row must exist first
    ''' or that update changes nothing.
    ''' </summary>
    Public Shared Sub Reg_Solicitante(ByVal OcorrenciaID As String) 'Incluir Ocorrencia
        Dim strSql As New StringBuilder
        Dim DataHora As DateTime = DateTime.Now
        Dim conn As SqlConnection

        strSql.AppendLine("Insert into Solicitante (OcorrenciaID, RegistroDT) values (")
        strSql.AppendLine("@OcorrenciaID, @RegistroDT")
        strSql.AppendLine(")")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)

            .CommandType = CommandType.Text

            .Parameters.Add("@OcorrenciaID", SqlDbType.BigInt).Value = OcorrenciaID
            ' SmallDateTime is stored to the minute, so RegistroDT here is rounded from DataHora.
            .Parameters.Add("@RegistroDT", SqlDbType.SmallDateTime).Value = DataHora

            Try

                .ExecuteReader(CommandBehavior.CloseConnection)

            Catch ex As Exception
                Throw ex

            Finally

                conn.Close()
                conn.Dispose()

            End Try

        End With

    End Sub

    ''' <summary>
    ''' Returns the health-programme patient registered for a phone. A Nothing DDD or number is sent
    ''' as an empty string, so the filter then compares against empty stored values.
    ''' </summary>
    Public Shared Function Seleciona_Paciente_ProgSaude(ByVal telefoneDDD As String, ByVal telefoneNM As String) As DataTable
        Dim cmd = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT PacienteNM, PacienteCNS FROM TelProgramaSaude WHERE TelProgramaSaudeDDD=@telefoneDDD AND TelProgramaSaudeNM=@telefoneNM"
        cmd.Parameters.Add(New SqlParameter("@telefoneDDD", If(telefoneDDD, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@telefoneNM", If(telefoneNM, String.Empty)))
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Address previously registered for the phone in TEL_PRESTADORA_TELEFONIA_END, with the same
    ''' null handling as Seleciona_Paciente_ProgSaude.
    ''' </summary>
    Public Shared Function Busca_Endereco_Prev_Cadastro_Prestadora(ByVal telefoneDDD As String, ByVal telefoneNM As String) As DataTable

        Dim cmd = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT LogradouroTP,Logradouro,Numero,Bairro,ReferenciaDS,MunicipioID, Cod_Bairro " & _
        "From TEL_PRESTADORA_TELEFONIA_END Where TelefoneDDD = @telefoneDDD and TelefoneNM=@telefoneNM"
        cmd.Parameters.Add(New SqlParameter("@telefoneDDD", If(telefoneDDD, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@telefoneNM", If(telefoneNM, String.Empty)))
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Same lookup in TEL_GARVEZO_TELEFONIA_END, the table Atualiza_Endereco_BaseGarvezo writes.
    ''' </summary>
    Public Shared Function Busca_Endereco_Prev_Cadastro_Garvezo(ByVal telefoneDDD As String, ByVal telefoneNM As String) As DataTable

        Dim cmd = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT LogradouroTP,Logradouro,Numero,Bairro,Cod_Bairro, ReferenciaDS,MunicipioID " & _
        "From TEL_GARVEZO_TELEFONIA_END Where TelefoneDDD = @telefoneDDD and TelefoneNM=@telefoneNM"
        cmd.Parameters.Add(New SqlParameter("@telefoneDDD", If(telefoneDDD, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@telefoneNM", If(telefoneNM, String.Empty)))
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Two statements run as one batch. The first inserts the victim row named Paciente followed by
    ''' ivitima, for example Paciente 2. The second inserts a FichaOcorrenciaVitima row with four
    ''' '0' fields for the newest VitimaID of the occurrence, so it relies on the new victim having
    ''' the largest id for that occurrence.
    ''' </summary>
    Public Shared Sub Reg_Vitima(ByVal OcorrenciaID As String, ByVal ivitima As Integer) 'Incluir Ocorrencia 'Registrar Nova Vitima

        Dim cmd = Acesso_Dados.CreateCommand()

        cmd.CommandText = "Insert into Vitimas (OcorrenciaID, VitimaNM) values (@OcorrenciaID,'Paciente " & ivitima & "')"
        cmd.CommandText = cmd.CommandText & " Insert into FichaOcorrenciaVitima Select top 1 OcorrenciaID, VitimaID, '0' as FichaDistancia, '0' as FichaLocal, '0' as FichaTransporte, '0' as FichaConclusao From Vitimas Where OcorrenciaID = @OcorrenciaID order by VitimaID DESC"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))

        Acesso_Dados.ExecuteNoneQuery(cmd)

    End Sub

    ''' <summary>
    ''' Reads every victim of the occurrence, then inserts one PosicaoOcorrencias row per victim,
    ''' all with the same timestamp and with usuarioID as both OperadorDestino and OperadorID.
    ''' LeituraDTHR is filled at once, so these rows never show as unread in Verifica_Mensagem, and
    ''' Confirma_Selecao_Oco accepts them only for this user. With no victims, nothing is inserted.
    ''' </summary>
    Public Shared Sub Reg_PosicaoOcorrencia(ByVal OcorrenciaID As String, ByVal usuarioID As String)  ' Registrar Posicao da Ocorrencia
        Dim Reader As SqlDataReader
        Dim dt As New DataTable
        Dim conn As SqlConnection
        Dim strSql As New StringBuilder
        Dim agora As DateTime = DateTime.Now
        strSql.AppendLine("Select VitimaID From Vitimas ")
        strSql.AppendLine("where OcorrenciaID = @OcorrenciaID")
        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@OcorrenciaID", SqlDbType.BigInt).Value = OcorrenciaID
            Try
                Reader = .ExecuteReader()
                If Reader.HasRows Then
                    dt.Load(Reader)
                End If
            Catch ex As Exception
                Throw ex
            Finally
                conn.Close()
            End Try

            Try

                conn = Conexao.AbreConexao()
                ' The same SqlCommand is reused, and its text and parameters are rebuilt on each
                ' pass; Parameters.Clear keeps the previous victim's values from piling up.
                For i As Integer = 0 To dt.Rows.Count - 1
                    strSql.Clear()
                    strSql.AppendLine("Insert into PosicaoOcorrencias (OcorrenciaID, VitimaID, OrigemDTHR, OperadorDestino, OperadorID, LeituraDTHR, RegistroDT)")
                    strSql.AppendLine("Values (")
                    strSql.AppendLine("@OcorrenciaID,")
                    strSql.AppendLine("@VitimaID,")
                    strSql.AppendLine("@OrigemDTHR,")
                    strSql.AppendLine("@OperadorDestino,")
                    strSql.AppendLine("@OperadorID,")
                    strSql.AppendLine("@LeituraDTHR,")
                    strSql.AppendLine("@RegistroDT")
                    strSql.AppendLine(")")
                    .CommandText = strSql.ToString
                    .CommandType = CommandType.Text
                    .Parameters.Clear()
                    .Parameters.Add("@OcorrenciaID", SqlDbType.BigInt).Value = OcorrenciaID
                    .Parameters.Add("@VitimaID", SqlDbType.Int).Value = Convert.ToInt32(dt.Rows(i).Item("VitimaID").ToString)
                    .Parameters.Add("@OrigemDTHR", SqlDbType.DateTime).Value = agora
                    .Parameters.Add("@OperadorDestino", SqlDbType.Int).Value = Convert.ToInt32(usuarioID)
                    .Parameters.Add("@OperadorID", SqlDbType.Int).Value = Convert.ToInt32(usuarioID)
                    .Parameters.Add("@LeituraDTHR", SqlDbType.DateTime).Value = agora
                    .Parameters.Add("@RegistroDT", SqlDbType.DateTime).Value = agora
                    .Connection = conn
                    Try
                        .ExecuteNonQuery()
                    Catch ex As Exception
                        Throw ex
                    End Try
                Next
            Catch ex As Exception
                Throw ex
            Finally
                dt.Clear()
                conn.Close()
                conn.Dispose()
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Inserts a PosicaoOcorrencias row only for the newest victim, the highest VitimaID of the
    ''' occurrence. The timestamp is formatted and parsed back to drop fractions of a second. If the
    ''' occurrence has no victim, dt.Rows(0) throws.
    ''' </summary>
    Public Shared Sub Reg_PosicaoOcorrencia_NovaVitima(ByVal OcorrenciaID As String, ByVal usuarioID As String)  ' Registrar Posicao da Ocorrencia
        Dim dt As New DataTable
        Dim Reader As SqlDataReader
        Dim conn As SqlConnection
        Dim strSql As New StringBuilder
        Dim agora As DateTime = CDate(Format(Now, "yyyy/MM/dd HH:mm:ss"))
        strSql.AppendLine("Select top 1 VitimaID From Vitimas where")
        strSql.AppendLine("OcorrenciaID = @OcorrenciaID")
        strSql.AppendLine("Order by vitimaid desc")
        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@OcorrenciaID", SqlDbType.BigInt).Value = Convert.ToInt64(OcorrenciaID)
            Try
                Reader = .ExecuteReader()
                If Reader.HasRows Then
                    dt.Load(Reader)
                End If
            Catch ex As Exception
                Throw ex
            Finally
                conn.Close()
            End Try

            strSql.Clear()
            .Parameters.Clear()
            strSql.AppendLine("Insert into PosicaoOcorrencias (OcorrenciaID, VitimaID, OrigemDTHR, OperadorDestino, OperadorID, LeituraDTHR,RegistroDT)")
            strSql.AppendLine("Values (")
            strSql.AppendLine("@OcorrenciaID,")
            strSql.AppendLine("@VitimaID,")
            strSql.AppendLine("@OrigemDTHR,")
            strSql.AppendLine("@OperadorDestino,")
            strSql.AppendLine("@OperadorID,")
            strSql.AppendLine("@LeituraDTHR,")
            strSql.AppendLine("@RegistroDT")
            strSql.AppendLine(")")

            .CommandText = strSql.ToString
            .Parameters.Add("@OcorrenciaID", SqlDbType.BigInt).Value = Convert.ToInt64(OcorrenciaID)
            .Parameters.Add("@VitimaID", SqlDbType.Int).Value = Convert.ToInt32(dt.Rows(0).Item("VitimaID").ToString)
            .Parameters.Add("@OrigemDTHR", SqlDbType.DateTime).Value = agora
            .Parameters.Add("@OperadorDestino", SqlDbType.Int).Value = Convert.ToInt32(usuarioID)
            .Parameters.Add("@OperadorID", SqlDbType.Int).Value = Convert.ToInt32(usuarioID)
            .Parameters.Add("@LeituraDTHR", SqlDbType.DateTime).Value = agora
            .Parameters.Add("@RegistroDT", SqlDbType.DateTime).Value = agora

            conn = Conexao.AbreConexao()
            Try
                .Connection = conn
                .ExecuteReader()
            Catch ex As Exception
                Throw ex
            Finally
                conn.Close()
                conn.Dispose()
            End Try

        End With
    End Sub

    ''' <summary>
    ''' Upserts the caller's address by phone in TEL_GARVEZO_TELEFONIA_END. A SELECT decides between
    ''' UPDATE and INSERT, and both run on the same command after its parameters are cleared.
    ''' </summary>
    Public Shared Sub Atualiza_Endereco_BaseGarvezo(ByVal solicNM As String, ByVal telefoneDDD As String, ByVal telefoneNM As String, _
                                   ByVal logradouroTP_Solic As String, ByVal logradouroNM_Solic As String, _
                                   ByVal numero_Solic As String, ByVal bairroNM_Solic As String, ByVal bairroCOD_Solic As Integer, _
                           ByVal pref_Solic As String, ByVal estadoID_Solic As String, ByVal municipioID_Solic As String, usuarioID As Integer, ByVal ocorrenciaID As Long) 'Incluir Ocorrencia 'Atualizar Endereco do Solicitante

        Dim strSql As New StringBuilder
        Dim DtReg As DateTime = DateTime.Now
        Dim conn As SqlConnection
        Dim achou As Boolean = False

        'verifica se já existe telefone cadastrado
        strSql.AppendLine("SELECT TelefoneDDD, TelefoneNM FROM TEL_GARVEZO_TELEFONIA_END WHERE")
        strSql.AppendLine("TelefoneDDD = @TelefoneDDD AND")
        strSql.AppendLine("TelefoneNM = @TelefoneNM")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@TelefoneDDD", SqlDbType.VarChar).Value = telefoneDDD
            .Parameters.Add("@TelefoneNM", SqlDbType.VarChar).Value = telefoneNM

            Try

                ' Only whether a row exists is used; the reader is not read, and it is left to the
                ' connection close.
                achou = IIf(.ExecuteReader().HasRows, True, False)

            Catch ex As Exception
                Throw ex

            Finally

                conn.Close()

            End Try

            strSql.Clear()
            .Parameters.Clear()

            If achou Then
                strSql.AppendLine("Update TEL_GARVEZO_TELEFONIA_END SET")
                strSql.AppendLine("LogradouroTP = @LogradouroTP,")
                strSql.AppendLine("Logradouro = @Logradouro,")
                strSql.AppendLine("Numero = @Numero,")
                strSql.AppendLine("Bairro = @Bairro,")
                strSql.AppendLine("Cod_Bairro = @Cod_Bairro,")
                strSql.AppendLine("ReferenciaDS = @ReferenciaDS,")
                strSql.AppendLine("EstadoID = @EstadoID,")
                strSql.AppendLine("MunicipioID = @MunicipioID,")
                strSql.AppendLine("OperadorID = @OperadorID, ")
                strSql.AppendLine("RegistroDT = @RegistroDT")
                strSql.AppendLine("WHERE TelefoneDDD = @telefoneDDD AND TelefoneNM = @TelefoneNM")
            Else
                strSql.AppendLine("INSERT INTO TEL_GARVEZO_TELEFONIA_END (TelefoneDDD, TelefoneNM, LogradouroTP, Logradouro, Numero, Bairro, Cod_Bairro,  ReferenciaDS, MunicipioID, EstadoID, OperadorID, RegistroDT)")
                strSql.AppendLine("VALUES (")
                strSql.AppendLine("@TelefoneDDD,")
                strSql.AppendLine("@TelefoneNM,")
                strSql.AppendLine("@LogradouroTP,")
                strSql.AppendLine("@Logradouro,")
                strSql.AppendLine("@Numero,")
                strSql.AppendLine("@Bairro,")
                strSql.AppendLine("@Cod_Bairro,")
                strSql.AppendLine("@ReferenciaDS,")
                strSql.AppendLine("@MunicipioID,")
                strSql.AppendLine("@EstadoID,")
                strSql.AppendLine("@OperadorID,")
                strSql.AppendLine("@RegistroDT")
                strSql.AppendLine(")")

            End If

            ' The connection closed after the check is replaced by a new one. The parameters below
            ' serve both the UPDATE and the INSERT, which use the same names.
            conn = Conexao.AbreConexao()
            .CommandText = strSql.ToString
            .Connection = conn


            .Parameters.Add("@LogradouroTP", SqlDbType.VarChar).Value = logradouroTP_Solic
            .Parameters.Add("@Logradouro", SqlDbType.VarChar).Value = logradouroNM_Solic
            .Parameters.Add("@Numero", SqlDbType.VarChar).Value = numero_Solic
            .Parameters.Add("@Bairro", SqlDbType.VarChar).Value = bairroNM_Solic
            .Parameters.Add("@Cod_Bairro", SqlDbType.Int).Value = bairroCOD_Solic
            .Parameters.Add("@ReferenciaDS", SqlDbType.VarChar).Value = pref_Solic
            .Parameters.Add("@EstadoID", SqlDbType.VarChar).Value = estadoID_Solic
            ' Convert.ToInt32 throws on empty or non-numeric municipioID_Solic before anything is
            ' written.
            .Parameters.Add("@MunicipioID", SqlDbType.Int).Value = Convert.ToInt32(municipioID_Solic)
            .Parameters.Add("@OperadorID", SqlDbType.Int).Value = usuarioID
            .Parameters.Add("@RegistroDT", SqlDbType.DateTime).Value = DtReg

            .Parameters.Add("@telefoneDDD", SqlDbType.VarChar).Value = telefoneDDD
            .Parameters.Add("@TelefoneNM", SqlDbType.VarChar).Value = telefoneNM

            Try

                .ExecuteReader()

            Catch ex As Exception
                Throw ex

            Finally

                conn.Close()
                conn.Dispose()

            End Try

        End With

    End Sub

    ''' <summary>
    ''' Overwrites every address and contact field of the Solicitante row created by Reg_Solicitante
    ''' for the occurrence. bairroCOD_Solic, municipioID_Solic, usuarioID and ocorrenciaID arrive as
    ''' text and are converted when the Int and BigInt parameters are sent, so they must hold
    ''' numbers.
    ''' </summary>
    Public Shared Sub Atualiza_Endereco_Solicitante(ByVal solicNM As String, ByVal telefoneDDD As String, ByVal telefoneNM As String, _
                               ByVal logradouroTP_Solic As String, ByVal logradouroNM_Solic As String, _
                               ByVal numero_Solic As String, ByVal bairroNM_Solic As String, ByVal complementoSolic As String, ByVal bairroCOD_Solic As String, _
                       ByVal pref_Solic As String, ByVal estadoID_Solic As String, ByVal municipioID_Solic As String, usuarioID As String, ByVal ocorrenciaID As String) 'Incluir Ocorrencia 'Atualizar Endereco do Solicitante

        Dim strSql As New StringBuilder
        Dim DtReg As DateTime = DateTime.Now
        Dim conn As SqlConnection

        strSql.AppendLine(" Update Solicitante Set SolicitanteNM = @solicNM, ")
        strSql.AppendLine(" TelefoneDDD = @telefoneDDD, ")
        strSql.AppendLine(" TelefoneNM = @telefoneNM, ")
        strSql.AppendLine(" LogradouroTP = @logradouroTP_Solic, ")
        strSql.AppendLine(" Logradouro = @logradouroNM_Solic, ")
        strSql.AppendLine(" Numero = @numero_Solic, ")
        strSql.AppendLine(" Bairro = @bairroNM_Solic, ")
        strSql.AppendLine(" Complemento = @complementoSolic, ")
        strSql.AppendLine(" Cod_Bairro = @bairroCOD_Solic, ")
        strSql.AppendLine(" ReferenciaDS = @pref_Solic, ")
        strSql.AppendLine(" EstadoID = @estadoID_Solic, ")
        strSql.AppendLine(" MunicipioID = @municipioID_Solic ,")
        strSql.AppendLine(" OperadorID = @usuarioID, ")
        strSql.AppendLine(" RegistroDT = @RegistroDT")
        strSql.AppendLine(" Where OcorrenciaID = @ocorrenciaID ")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)

            .CommandType = CommandType.Text

            .Parameters.Add("@solicNM", SqlDbType.VarChar).Value = solicNM
            .Parameters.Add("@telefoneDDD", SqlDbType.VarChar).Value = telefoneDDD
            .Parameters.Add("@telefoneNM", SqlDbType.VarChar).Value = telefoneNM
            .Parameters.Add("@logradouroTP_Solic", SqlDbType.VarChar).Value = logradouroTP_Solic
            .Parameters.Add("@logradouroNM_Solic", SqlDbType.VarChar).Value = logradouroNM_Solic
            .Parameters.Add("@numero_Solic", SqlDbType.VarChar).Value = numero_Solic
            .Parameters.Add("@bairroNM_Solic", SqlDbType.VarChar).Value = bairroNM_Solic
            .Parameters.Add("@complementoSolic", SqlDbType.VarChar).Value = complementoSolic
            .Parameters.Add("@bairroCOD_Solic", SqlDbType.Int).Value = bairroCOD_Solic
            .Parameters.Add("@pref_Solic", SqlDbType.VarChar).Value = pref_Solic
            .Parameters.Add("@estadoID_Solic", SqlDbType.VarChar).Value = estadoID_Solic
            .Parameters.Add("@municipioID_Solic", SqlDbType.Int).Value = municipioID_Solic
            .Parameters.Add("@usuarioID", SqlDbType.Int).Value = usuarioID
            .Parameters.Add("@ocorrenciaID", SqlDbType.BigInt).Value = ocorrenciaID
            .Parameters.Add("@RegistroDT", SqlDbType.DateTime).Value = DtReg

            .ExecuteReader(CommandBehavior.CloseConnection)

            conn.Close()
            conn.Dispose()

        End With

    End Sub

    ''' <summary>
    ''' Saves the occurrence form in two stages. First it updates the Ocorrencia row; then a history
    ''' step inserts into OCORRENCIA_QUEIXA only when the complaint text differs from the latest
    ''' stored one. VitimasNM is always written as 1.
    ''' </summary>
    Public Shared Sub Atualiza_Dados_Ocorrencia(ByVal telefoneDDD As String, ByVal telefoneNM As String, _
                               ByVal logradouroTP_Oco As String, ByVal logradouroNM_Oco As String, _
                               ByVal numero_Oco As String, ByVal bairroNM_oco As String, ByVal complementoOco As String, ByVal bairroCOD_Oco As String, _
                       ByVal pref_Oco As String, ByVal estadoID_Oco As String, ByVal municipioID_Oco As String, usuarioID As String, ByVal origem_Ocorrencia As String, ByVal ocorrenciaID As String, ByVal motivoID As String _
                       , ByVal tipoID As String, ByVal tp_ligacao As String, ByVal apelido As String, ByVal queixa As String) 'Incluir Ocorrencia 'Atualizar Endereco da Ocorrencia

        Dim vitimaNM As Integer = 1
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        Dim strSql As New StringBuilder
        Dim DataHora As DateTime = DateTime.Now
        Dim conn As SqlConnection

        strSql.AppendLine("Update Ocorrencia Set")
        strSql.AppendLine(" TelefoneDDD = @telefoneDDD ,")
        strSql.AppendLine(" TelefoneNM = @telefoneNM ,")
        strSql.AppendLine(" LogradouroTP = @logradouroTP_Oco ,")
        strSql.AppendLine(" Logradouro = @logradouroNM_Oco ,")
        strSql.AppendLine(" Numero = @numero_Oco ,")
        strSql.AppendLine(" Bairro = @bairroNM_oco ,")
        strSql.AppendLine(" Complemento = @complementoOco ,")
        strSql.AppendLine(" Cod_Bairro = @bairroCOD_Oco ,")
        strSql.AppendLine(" ReferenciaDS = @pref_Oco ,")
        strSql.AppendLine(" EstadoID = @estadoID_Oco ,")
        strSql.AppendLine(" MunicipioID = @municipioID_Oco ,")
        strSql.AppendLine(" OperadorID = @usuarioID , ")
        strSql.AppendLine(" OrigemOcoCOD = @origem_Ocorrencia , ")
        strSql.AppendLine(" MotivoID = @motivoID ,")
        strSql.AppendLine(" TipoID = @tipoID ,")
        strSql.AppendLine(" VitimasNM = @vitimaNM ,")
        strSql.AppendLine(" LigacaoTPID = @tp_ligacao ,")
        strSql.AppendLine(" RegistroDT = @RegistroDT ,")
        strSql.AppendLine(" OcorrenciaApelido = @apelido ,")
        strSql.AppendLine(" QueixaDS = @queixa ")
        strSql.AppendLine(" Where OcorrenciaID = @ocorrenciaID ")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text

            .Parameters.Add("@telefoneDDD", SqlDbType.VarChar).Value = telefoneDDD
            .Parameters.Add("@telefoneNM", SqlDbType.VarChar).Value = telefoneNM
            .Parameters.Add("@logradouroTP_Oco", SqlDbType.VarChar).Value = logradouroTP_Oco
            .Parameters.Add("@logradouroNM_Oco", SqlDbType.VarChar).Value = logradouroNM_Oco
            .Parameters.Add("@numero_Oco", SqlDbType.VarChar).Value = numero_Oco
            .Parameters.Add("@bairroNM_oco", SqlDbType.VarChar).Value = bairroNM_oco
            .Parameters.Add("@complementoOco", SqlDbType.VarChar).Value = complementoOco
            .Parameters.Add("@bairroCOD_Oco", SqlDbType.Int).Value = bairroCOD_Oco
            .Parameters.Add("@pref_Oco", SqlDbType.VarChar).Value = pref_Oco
            .Parameters.Add("@estadoID_Oco", SqlDbType.VarChar).Value = estadoID_Oco
            .Parameters.Add("@municipioID_Oco", SqlDbType.VarChar).Value = municipioID_Oco
            .Parameters.Add("@usuarioID", SqlDbType.Int).Value = usuarioID
            .Parameters.Add("@origem_Ocorrencia", SqlDbType.Int).Value = origem_Ocorrencia
            ' A motivoID that is not numeric, or is 0, is stored as NULL. OrElse keeps the numeric
            ' comparison from running on non-numeric text.
            If IsNumeric(motivoID) = False OrElse motivoID = 0 Then
                .Parameters.Add("@motivoID", SqlDbType.Int).Value = DBNull.Value
            Else
                .Parameters.Add("@motivoID", SqlDbType.Int).Value = motivoID
            End If

            ' tipoID is compared with 0 as a number, so it must be numeric text; a value of 0 is
            ' stored as NULL.
            If tipoID <> 0 Then
                .Parameters.Add("@tipoID", SqlDbType.Int).Value = tipoID
            Else
                .Parameters.Add("@tipoID", SqlDbType.Int).Value = DBNull.Value
            End If

            .Parameters.Add("@vitimaNM", SqlDbType.Int).Value = vitimaNM

            .Parameters.Add("@tp_ligacao", SqlDbType.Int).Value = tp_ligacao
            .Parameters.Add("@apelido", SqlDbType.VarChar).Value = apelido
            .Parameters.Add("@queixa", SqlDbType.Text).Value = queixa

            .Parameters.Add("@ocorrenciaID", SqlDbType.BigInt).Value = ocorrenciaID
            .Parameters.Add("@RegistroDT", SqlDbType.DateTime).Value = DataHora

            Dim rdr As SqlDataReader

            Try

                .ExecuteNonQuery()

            Catch ex As Exception
                Throw ex

            Finally

                conn.Close()

            End Try

            Dim dt As New DataTable

            strSql.Clear()
            ' Latest complaint for the occurrence by DTHR, used to skip writing an unchanged
            ' complaint.
            strSql.AppendLine("SELECT TOP 1 QUEIXADS FROM OCORRENCIA_QUEIXA WHERE OCORRENCIAID = @OCORRENCIAID ORDER BY DTHR DESC")

            .CommandText = strSql.ToString
            .Parameters.Clear()
            .Parameters.Add("@OCORRENCIAID", SqlDbType.BigInt).Value = Convert.ToInt64(ocorrenciaID)

            Try
                conn = Conexao.AbreConexao()
                .Connection = conn

                rdr = .ExecuteReader()

                If rdr.HasRows Then
                    dt.Load(rdr)
                End If

            Catch ex As Exception
                Throw ex

            Finally
                conn.Close()
            End Try

            strSql.Clear()

            ' Inserts when there is no history yet or when the text changed. For example, a latest
            ' 'dor' and a new 'dor' leave strSql empty and nothing is written, while 'dor'
            ' followed by 'febre' adds a row.
            If dt.Rows.Count > 0 Then

                If CStr(dt.Rows(0)("QUEIXADS")) <> queixa Then

                    strSql.AppendLine("INSERT INTO OCORRENCIA_QUEIXA (OCORRENCIAID, QUEIXADS, DTHR, OPERADORID)")
                    strSql.AppendLine("VALUES (")
                    strSql.AppendLine("@OCORRENCIAID,")
                    strSql.AppendLine("@QUEIXADS,")
                    strSql.AppendLine("@DTHR,")
                    strSql.AppendLine("@OPERADORID")
                    strSql.AppendLine(")")

                End If

            Else

                strSql.AppendLine("INSERT INTO OCORRENCIA_QUEIXA (OCORRENCIAID, QUEIXADS, DTHR, OPERADORID)")
                strSql.AppendLine("VALUES (")
                strSql.AppendLine("@OCORRENCIAID,")
                strSql.AppendLine("@QUEIXADS,")
                strSql.AppendLine("@DTHR,")
                strSql.AppendLine("@OPERADORID")
                strSql.AppendLine(")")

            End If

            ' An empty builder means the complaint was unchanged and no statement runs.
            If strSql.ToString() <> String.Empty Then

                .CommandText = strSql.ToString
                .Parameters.Clear()
                .Parameters.Add("@OCORRENCIAID", SqlDbType.BigInt).Value = Convert.ToInt64(ocorrenciaID)
                .Parameters.Add("@QUEIXADS", SqlDbType.VarChar).Value = queixa
                .Parameters.Add("@DTHR", SqlDbType.DateTime).Value = DataHora
                .Parameters.Add("@OPERADORID", SqlDbType.Int).Value = Convert.ToInt32(usuarioID)

                Try

                    conn = Conexao.AbreConexao()
                    .Connection = conn

                    .ExecuteNonQuery()

                Catch ex As Exception
                    Throw ex
                Finally

                    conn.Close()
                    conn.Dispose()

                End Try

            End If

            ' rdr was opened by the history SELECT and is closed only here, after the insert.
            rdr.Close()
            dt.Clear()

        End With

    End Sub

    ''' <summary>
    ''' Builds one batch that starts with the victim SELECT already in CommandText, appends
    ''' statements per victim, and sends it once through ExecuteNoneQuery. ProcessoTP chooses the
    ''' action. Encerramento closes each victim's open position row and sets OcorrenciaFinalDT.
    ''' EmFila closes it and inserts a new row addressed to EncaminhamentoTP, leaving Ocorrencia
    ''' unchanged. Any other value closes it with txtOrigem and also sets LigacaoTPID.
    ''' </summary>
    Public Shared Sub Atualiza_PosicaoOcorrencia(ByVal OcorrenciaID As String, ByVal usuarioID As String, ByVal txt_Origem As String, ByVal ligacaoTPID As String, ByVal EncaminhamentoTP As String, ByVal ProcessoTP As String) 'Incluir Ocorrencia 'Atualizar Posicao da Ocorrencia

        Dim cmd As SqlCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select VitimaID From Vitimas where OcorrenciaID = @OcorrenciaID"
        cmd.Parameters.Add("@OcorrenciaID", SqlDbType.VarChar).Value = If(OcorrenciaID, String.Empty)
        Dim ds_Oco As DataTable = Acesso_Dados.ExecuteReader(cmd)

        Dim agora As DateTime = CDate(Format(Now, "yyyy/MM/dd HH:mm:ss")) 'Formata a data para gravacao no banco

        ' VitimaID values are written into the text directly. The shared values are parameters
        ' added once after the loop and used by every statement. With no victims, only the
        ' Ocorrencia update, if any, runs.
        For i As Integer = 0 To ds_Oco.Rows.Count - 1
            If ProcessoTP = "Encerramento" Then
                cmd.CommandText = cmd.CommandText & " Update PosicaoOcorrencias Set DestinoDTHR = @now , EncaminhamentoTP=@EncaminhamentoTP where OcorrenciaID = @OcorrenciaID and VitimaID=" & ds_Oco.Rows(i)("VitimaID") & " and DestinoDTHR is null"
            ElseIf ProcessoTP = "EmFila" Then
                cmd.CommandText = cmd.CommandText & " Update PosicaoOcorrencias Set DestinoDTHR = @now , EncaminhamentoTP=@EncaminhamentoTP, txtDestino=@txt_Origem where OcorrenciaID = @OcorrenciaID and VitimaID=" & ds_Oco.Rows(i)("VitimaID") & " and DestinoDTHR is null"
                ' The new row takes EncaminhamentoTP as OperadorDestino and txt_Origem as both
                ' txtOrigem and txtDestino. Its DestinoDTHR and LeituraDTHR stay NULL, so it
                ' becomes the next open, unread row.
                cmd.CommandText = cmd.CommandText & " Insert into PosicaoOcorrencias (OcorrenciaID, VitimaID,OrigemDTHR, OperadorOrigem, OperadorDestino, OperadorID,txtOrigem, txtDestino, RegistroDT) values (@OcorrenciaID," & ds_Oco.Rows(i)("VitimaID") & "," & " @now ," & "@usuarioID" & "," & "@EncaminhamentoTP" & "," & "@usuarioID" & ",@txt_Origem,@txt_Origem," & " @now " & ")"
            Else
                cmd.CommandText = cmd.CommandText & " Update PosicaoOcorrencias Set DestinoDTHR = @now , EncaminhamentoTP=@EncaminhamentoTP, txtOrigem=@txt_Origem where OcorrenciaID = @OcorrenciaID and VitimaID=" & ds_Oco.Rows(i)("VitimaID") & " and DestinoDTHR is null"
            End If
        Next


        If ProcessoTP = "Encerramento" Then

            ' The final date and RegistroDT get the same @now as the position rows closed above.
            cmd.CommandText = cmd.CommandText & " Update Ocorrencia Set OcorrenciaFinalDT = @now , RegistroDT= @now  where OcorrenciaID = @OcorrenciaID"

        ElseIf ProcessoTP = "EmFila" Then
        Else
            cmd.CommandText = cmd.CommandText & " Update Ocorrencia Set OcorrenciaFinalDT = @now , RegistroDT= @now , LigacaoTPID=@ligacaoTPID where OcorrenciaID = @OcorrenciaID"
        End If

        cmd.Parameters.Add("@now", SqlDbType.DateTime).Value = agora
        cmd.Parameters.Add("@usuarioID", SqlDbType.VarChar).Value = If(usuarioID, String.Empty)
        cmd.Parameters.Add("@txt_Origem", SqlDbType.VarChar).Value = If(txt_Origem, String.Empty)
        cmd.Parameters.Add("@ligacaoTPID", SqlDbType.VarChar).Value = If(ligacaoTPID, String.Empty)
        cmd.Parameters.Add("@EncaminhamentoTP", SqlDbType.VarChar).Value = If(EncaminhamentoTP, String.Empty)

        Acesso_Dados.ExecuteNoneQuery(cmd)
        ds_Oco.Clear()

    End Sub

    ''' <summary>
    ''' Counts calls per phone and call type in TelSolicitante. A row for the DDD, number and Status
    ''' gets QtdVezes plus one (3 becomes 4); otherwise a row with QtdVezes 1 is inserted. The phone
    ''' parameters added for the SELECT stay on the command and are reused by the write.
    ''' </summary>
    Public Shared Sub Estatistica_Telefone(ByVal OcorrenciaID As String, ByVal usuarioID As String, ByVal telefoneDDD As String, ByVal telefoneNM As String, ByVal ligacaoTPID As Integer) 'Incluir Ocorrencia 'Atualizar Posicao da Ocorrencia

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        ' ligacaoTPID is an Integer, so concatenating it into the Status filter adds only digits.
        cmd.CommandText = "Select QtdVezes From TelSolicitante where TelefoneDDD = @telefoneDDD and TelefoneNM = @telefoneNM and Status=" & ligacaoTPID
        cmd.Parameters.Add(New SqlParameter("@telefoneDDD", If(telefoneDDD, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@telefoneNM", If(telefoneNM, String.Empty)))
        Dim ds_Oco As DataTable = Acesso_Dados.ExecuteReader(cmd)

        If ds_Oco.Rows.Count > 0 Then
            Dim qtdEstatistica As Object = ds_Oco.Rows(0)("QtdVezes")
            ' QtdVezes is incremented as a late-bound Object, and the result is written into the
            ' SQL text.
            qtdEstatistica = qtdEstatistica + 1
            cmd.CommandText = "Update TelSolicitante Set QtdVezes = " & qtdEstatistica & ", RegistroDT ='" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "'" & " where TelefoneDDD = @telefoneDDD and TelefoneNM = @telefoneNM and Status = " & ligacaoTPID
        Else
            cmd.CommandText = "Insert into TelSolicitante (TelefoneDDD, TelefoneNM, Status, QtdVezes, OperadorID, RegistroDT) values (@telefoneDDD,@telefoneNM," & ligacaoTPID & ",1, @usuarioID,'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
            cmd.Parameters.Add(New SqlParameter("@usuarioID", usuarioID))
        End If
        ds_Oco.Clear()

        Acesso_Dados.ExecuteNoneQuery(cmd)

    End Sub

    ''' <summary>
    ''' OcorrenciaID is a Long, so concatenating it into the text adds only digits.
    ''' </summary>
    Public Shared Function Seleciona_Vitima(ByVal OcorrenciaID As Long) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select VitimaID From Vitimas where OcorrenciaID = " & OcorrenciaID

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Records a link from OcorrenciaID (OcorrenciaP) to Relac_Oco (OcorrenciaS). All values are
    ''' numeric types or the formatted clock, so the text holds only digits and the timestamp.
    ''' </summary>
    Public Shared Sub Relaciona_Ocorrencia(ByVal OcorrenciaID As Long, ByVal Relac_Oco As Long, ByVal usuarioID As Integer)   'Relacionar Ocorrência

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Insert into RelacionaOcorrencias (OcorrenciaP, OcorrenciaS,OperadorID, RegistroDT) values (" & OcorrenciaID & "," & Relac_Oco & "," & usuarioID & ",'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "')"
        Acesso_Dados.ExecuteNoneQuery(cmd)

    End Sub

    ''' <summary>
    ''' Reads the occurrence fields Atualiza_Dados_Ocorrencia writes, plus RISCOCOD and the Regulado
    ''' flag set by atualiza_flag_regulacao.
    ''' </summary>
    Public Shared Function Seleciona_Dados_Ocorrencia(ByVal OcorrenciaID As Long) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select TelefoneDDD,TelefoneNM, MotivoID,TipoID, RISCOCOD, VitimasNM,QueixaDS,LogradouroTP,Logradouro,Numero,Bairro, Cod_Bairro, ReferenciaDS,MunicipioID,LigacaoTPID,OcorrenciaApelido,OrigemOcoCOD, Complemento, Regulado From Ocorrencia (nolock) Where OcorrenciaID = " & OcorrenciaID

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Returns the default call type from the first ParametrosGerais row; an empty table makes
    ''' Rows(0) throw.
    ''' </summary>
    Public Shared Function Seleciona_LigacaoTP_Padrao() As Integer
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select LigacaoTP_Padrao From ParametrosGerais"

        Dim fn_rdr As DataTable = Acesso_Dados.ExecuteReader(cmd)
        Dim ligacaoTP_Padrao As Integer = CInt(fn_rdr.Rows(0)("LigacaoTP_Padrao"))

        fn_rdr.Clear()

        Return ligacaoTP_Padrao

    End Function

    Public Shared Function Seleciona_Dados_Solicitante(ByVal OcorrenciaID As Long) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select SolicitanteNM,TelefoneDDD,TelefoneNM,EmocionalID,LogradouroTP,Logradouro,Numero,Bairro,Cod_Bairro, ReferenciaDS,MunicipioID,RelSolicitanteVitimaID, Complemento From Solicitante Where OcorrenciaID = " & OcorrenciaID

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Returns open position rows (no DestinoDTHR) that nobody has read, or that this user has
    ''' read. An empty result means either every open row was read by some other operator or none is
    ''' open.
    ''' </summary>
    Public Shared Function Confirma_Selecao_Oco(ByVal OcorrenciaID As String, ByVal usuarioID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "select * from PosicaoOcorrencias where OcorrenciaID= @OcorrenciaID" & _
        " and ((destinoDTHR is null and LeituraDTHR is null) or (destinoDTHR is null and LeituraDTHR is not null and operadorid=@usuarioID))"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
        cmd.Parameters.Add(New SqlParameter("@usuarioID", usuarioID))

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Current RISCOCOD, the value Risco_COD, Atualiza_Risco_Oco and AtualizaOcorrencia write.
    ''' </summary>
    Public Shared Function Selecao_Risco_Oco(ByVal OcorrenciaID As String) As DataTable

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT RISCOCOD FROM OCORRENCIA WHERE OcorrenciaID=@OcorrenciaID"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Shared Sub Atualiza_Risco_Oco(ByVal OcorrenciaID As String, ByVal RiscoCOD As String)

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "UPDATE OCORRENCIA SET RISCOCOD= @RiscoCOD WHERE OCORRENCIAID=@OcorrenciaID"
        cmd.Parameters.Add(New SqlParameter("@RiscoCOD", RiscoCOD))
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
        Acesso_Dados.ExecuteNoneQuery(cmd)

    End Sub

    ''' <summary>
    ''' Returns unread open rows that carry a txtOrigem and are addressed to the user or to operator
    ''' id 94 or 93; DISTINCT collapses rows with the same text. Atualiza_DTHR_Leitura_Oco stamps
    ''' LeituraDTHR and so removes them from this result.
    ''' </summary>
    Public Shared Function Verifica_Mensagem(ByVal OcorrenciaID As String, ByVal usuarioID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT distinct OcorrenciaID, txtOrigem  FROM PosicaoOcorrencias WHERE DestinoDTHR is null  AND (OperadorDestino=@usuarioID or OperadorDestino=94 or OperadorDestino=93) and OcorrenciaID=@OcorrenciaID  and LeituraDTHR is null AND txtOrigem IS NOT NULL"
        cmd.Parameters.Add(New SqlParameter("@usuarioID", usuarioID))
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))

        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Marks every open, unread position row of the occurrence as read now, whoever it is addressed
    ''' to; rows already read keep their time.
    ''' </summary>
    Public Shared Sub Atualiza_DTHR_Leitura_Oco(ByVal OcorrenciaID As String)
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = " Update PosicaoOcorrencias Set LeituraDTHR = '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "' where OcorrenciaID = @OcorrenciaID and DestinoDTHR is null and LeituraDTHR is null"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
        Acesso_Dados.ExecuteNoneQuery(cmd)
    End Sub

    ''' <summary>
    ''' Moves each victim's position to usuarioID. The latest row supplies the previous destination
    ''' operator and text. The open, unread row is closed with EncaminhamentoTP set to the user, and
    ''' a new row is inserted with the previous destination as OperadorOrigem and the user as
    ''' OperadorDestino and OperadorID. Each victim is sent as its own batch.
    ''' </summary>
    Public Shared Sub Transfe_Usuario_Oco(ByVal OcorrenciaID As String, ByVal usuarioID As String)

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select VitimaID From Vitimas where OcorrenciaID = @OcorrenciaID"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", If(OcorrenciaID, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@usuarioID", If(usuarioID, String.Empty)))

        Dim ds_Oco As DataTable = Acesso_Dados.ExecuteReader(cmd)
        Dim ds_Oco2 As DataTable

        For i As Integer = 0 To ds_Oco.Rows.Count - 1
            cmd.CommandText = "Select top 1 txtDestino,OPERADORDESTINO From PosicaoOcorrencias Where OcorrenciaID = @OcorrenciaID and VitimaID = " & ds_Oco.Rows(i)("VitimaID") & " order by RegistroDT DESC"
            ds_Oco2 = Acesso_Dados.ExecuteReader(cmd)

            ' @txtDestino is removed and added again so that each victim's batch carries its own
            ' previous txtDestino.
            If cmd.Parameters.Contains("@txtDestino") Then
                cmd.Parameters.RemoveAt("@txtDestino")
            End If
            ' Rows(0) requires at least one position row per victim; a victim without one makes
            ' this throw.
            cmd.Parameters.Add(New SqlParameter("@txtDestino", ds_Oco2.Rows(0)("txtDestino").ToString))

            ' Only a row that is both open and unread is closed; a row already read stays open
            ' alongside the new one.
            cmd.CommandText = "Update PosicaoOcorrencias Set LeituraDTHR='" & Format(Now, "yyyy/MM/dd HH:mm:sss") & "',DestinoDTHR = '" & Format(Now, "yyyy/MM/dd HH:mm:sss") & "', EncaminhamentoTP=@usuarioID where OcorrenciaID = @OcorrenciaID and VitimaID=" & ds_Oco.Rows(i)("VitimaID") & " and DestinoDTHR is null and LeituraDTHR is null"
            ' The new row gets an empty txtDestino, and its LeituraDTHR and DestinoDTHR stay NULL,
            ' so it counts as open and unread.
            cmd.CommandText = cmd.CommandText & " Insert into PosicaoOcorrencias (OcorrenciaID, VitimaID, OrigemDTHR, OperadorOrigem, OperadorDestino, OperadorID,txtOrigem, txtDestino, RegistroDT) values (@OcorrenciaID," & ds_Oco.Rows(i)("VitimaID") & "," & "'" & Format(Now, "yyyy/MM/dd HH:mm:sss") & "'," & ds_Oco2.Rows(0)("OperadorDestino") & ",@usuarioID,@usuarioID,@txtDestino,'" & "" & "'," & "'" & Format(Now, "yyyy/MM/dd HH:mm:sss") & "'" & ")"
            Acesso_Dados.ExecuteNoneQuery(cmd)
            ds_Oco2.Clear()

        Next

        ds_Oco.Clear()


    End Sub

    ''' <summary>
    ''' Decision history for one victim, newest DECISAOID first, leaving out rows with STATUS 'A',
    ''' which Atualiza_DecisaoTecnica sets on a row it replaces. The LEFT JOINs keep a decision
    ''' whose transport, destination or intercurrence id is NULL or unmatched, with that description
    ''' NULL.
    ''' </summary>
    Public Shared Function Lista_DecisaoTecnica(ByVal OcorrenciaID As String, ByVal VitimaID As String) As DataTable

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()

        cmd.CommandText = "SELECT HDG.DECISAOID, HDG.OCORRENCIAID, HDG.VITIMAID, HDG.DECISAO_GESTORAID, HDG.OPERADORID_DECISAO_GESTORAID, " & _
 "HDG.DTHR_DECISAO_GESTORAID, HDG.DESTINOID, HDG.OPERADORID_DESTINOID, HDG.DTHR_DESTINOID, " & _
 "HDG.INTERCORRENCIAID, HDG.OPERADORID_INTERCORRENCIAID, HDG.DTHR_INTERCORRENCIAID, " & _
 "HDG.OBSERVACAO, HDG.STATUS, TD.TRANSPORTEDS AS TRANSPORTE, UD.UNIDADEDS AS DESTINO, IT.INTERCORRENCIADS AS INTERCORRENCIA " & _
 "FROM HISTORICO_DECISAO_GESTORA HDG " & _
 "LEFT JOIN INTERCORRENCIAS IT ON(IT.INTERCORRENCIAID=HDG.INTERCORRENCIAID) " & _
 "LEFT JOIN UNIDADESDESTINO UD ON (UD.UNIDADECOD=HDG.DESTINOID) " & _
 "LEFT JOIN TRANSPORTEDS TD ON (TD.TRANSPORTEID=HDG.DECISAO_GESTORAID) " & _
 "WHERE HDG.OCORRENCIAID = @OcorrenciaID AND HDG.VITIMAID = @VitimaID AND HDG.STATUS <> 'A' " & _
 "ORDER BY HDG.DECISAOID DESC"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
        cmd.Parameters.Add(New SqlParameter("@VitimaID", VitimaID))

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Counts STATUS 'N' decisions for the victim; the table always has one row with CONTADOR,
    ''' which is 0 when there are none.
    ''' </summary>
    Public Shared Function Seleciona_DecisaoTecnica(ByVal OcorrenciaID As String, ByVal VitimaID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT COUNT(*) AS CONTADOR FROM HISTORICO_DECISAO_GESTORA WHERE OCORRENCIAID = @OcorrenciaID AND VITIMAID = @VitimaID AND STATUS = 'N'"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
        cmd.Parameters.Add(New SqlParameter("@VitimaID", VitimaID))

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Shared Sub Atualiza_DecisaoTecnica(ByVal OcorrenciaID As String, ByVal VitimaID As String, ByVal DecisaoID As String, ByVal usuarioID As Integer, ByVal txtOBS As String, ByVal IntercorrenciaID As String, ByVal UnidadeDestino As String, ByVal DecisaoTecnicaID As String, ByVal DecisaoST As String)
        Dim conn As SqlConnection
        Dim strSql As New StringBuilder

        If DecisaoID <> "" Then
            strSql.AppendLine(" UPDATE HISTORICO_DECISAO_GESTORA SET STATUS = 'A' WHERE OCORRENCIAID = @OcorrenciaID AND VITIMAID = @VitimaID AND DECISAOID = @DecisaoID ")
        End If

        strSql.AppendLine("  INSERT INTO HISTORICO_DECISAO_GESTORA (OCORRENCIAID ,VITIMAID ,DECISAO_GESTORAID ,OPERADORID_DECISAO_GESTORAID ,DTHR_DECISAO_GESTORAID" & _
                          " ,DESTINOID ,OPERADORID_DESTINOID ,DTHR_DESTINOID ,INTERCORRENCIAID ,OPERADORID_INTERCORRENCIAID ,DTHR_INTERCORRENCIAID ,OBSERVACAO" & _
                          " ,STATUS) ")
        strSql.AppendLine(" VALUES( ")
        strSql.AppendLine(" @OcorrenciaID, ")
        strSql.AppendLine(" @VitimaID, ")

        ' Each optional id is written as the literal NULL when it is not numeric. Its parameter is
        ' added below under the same IsNumeric test, so the SQL and the parameter list always
        ' match.
        If IsNumeric(DecisaoTecnicaID) Then
            strSql.AppendLine(" @DecisaoTecnicaID, ")
        Else
            strSql.AppendLine(" NULL, ")
        End If

        strSql.AppendLine(" @usuarioID, @Tempo, ")

        If IsNumeric(UnidadeDestino) Then
            strSql.AppendLine(" @UnidadeDestino, ")
        Else
            strSql.AppendLine(" NULL, ")
        End If

        strSql.AppendLine(" @usuarioID, @Tempo, ")

        If IsNumeric(IntercorrenciaID) Then
            strSql.AppendLine(" @IntercorrenciaID, ")
        Else
            strSql.AppendLine(" NULL, ")
        End If

        strSql.AppendLine(" @usuarioID, @Tempo, ")
        strSql.AppendLine(" @txtOBS, ")
        strSql.AppendLine(" @DecisaoST) ")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)

            .CommandType = CommandType.Text
            .Parameters.Add("@OcorrenciaID", SqlDbType.BigInt).Value = Convert.ToInt64(OcorrenciaID)
            .Parameters.Add("@VitimaID", SqlDbType.Int).Value = Convert.ToInt32(VitimaID)
            If DecisaoID <> "" Then
                .Parameters.Add("@DecisaoID", SqlDbType.Int).Value = Convert.ToInt32(DecisaoID)
            End If

            If IsNumeric(DecisaoTecnicaID) Then
                .Parameters.Add("@DecisaoTecnicaID", SqlDbType.Int).Value = Convert.ToInt32(DecisaoTecnicaID)
            End If

            .Parameters.Add("@usuarioID", SqlDbType.Int).Value = usuarioID

            If IsNumeric(UnidadeDestino) Then
                .Parameters.Add("@UnidadeDestino", SqlDbType.Int).Value = Convert.ToInt32(UnidadeDestino)
            End If

            If IsNumeric(IntercorrenciaID) Then
                .Parameters.Add("@IntercorrenciaID", SqlDbType.Int).Value = Convert.ToInt32(IntercorrenciaID)
            End If

            .Parameters.Add("@txtOBS", SqlDbType.VarChar).Value = txtOBS
            .Parameters.Add("@DecisaoST", SqlDbType.VarChar).Value = DecisaoST
            ' The formatted text is converted to DateTime when sent; the format drops fractions of
            ' a second.
            .Parameters.Add("@Tempo", SqlDbType.DateTime).Value = Format(Now, "yyyy/MM/dd HH:mm:ss")

            .ExecuteReader(CommandBehavior.CloseConnection)
            conn.Close()

        End With
    End Sub

    ''' <summary>
    ''' Returns the decision only while its STATUS is 'N'; a row marked 'A' gives an empty table.
    ''' </summary>
    Public Shared Function Seleciona_Info_DecisaoTecnica(ByVal DecisaoID As String) As DataTable

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT DECISAO_GESTORAID, DESTINOID, INTERCORRENCIAID, OBSERVACAO FROM HISTORICO_DECISAO_GESTORA WHERE DECISAOID=@DecisaoID AND STATUS = 'N'"
        cmd.Parameters.Add(New SqlParameter("@DecisaoID", DecisaoID))
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    ''' <summary>
    ''' Inner join, so an occurrence without a Solicitante row returns no rows.
    ''' </summary>
    Public Shared Function Seleciona_Info_Ocorrencia(ByVal OcorrenciaID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select tb_oco.LigacaoTPID, tb_Solic.telefoneDDD, tb_Solic.telefoneNM " & _
                          "From Ocorrencia  tb_oco (nolock) inner join Solicitante  tb_Solic (nolock) " & _
                          "on tb_oco.OcorrenciaID = tb_Solic.OcorrenciaID " & _
                          "Where tb_Oco.OcorrenciaId=@OcorrenciaID"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Shared Function Seleciona_Info_Paciente(ByVal OcorrenciaID As String, ByVal VitimaID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT Vitimas.VitimaNM, Vitimas.VitimaId, Vitimas.CPF, " & _
              "Vitimas.LogradouroTP, Vitimas.Logradouro, Vitimas.Numero, Vitimas.Bairro, Vitimas.CEP, Vitimas.ReferenciaDS, Vitimas.MunicipioID, " & _
              "Vitimas.TelefoneDDD, Vitimas.TelefoneNM, Vitimas.EstadoID, Vitimas.DocumentoTP, Vitimas.DocumentoNM, Vitimas.CNS, Vitimas.Sexo, " & _
              "Vitimas.Idade, Vitimas.IdadeTP, Vitimas.ClassifVitimaID, Vitimas.ImpressaoDiag, Vitimas.ReferenciaDS,Vitimas.Complemento " & _
              "FROM Vitimas (nolock) " & _
              "WHERE OcorrenciaID = @OcorrenciaID and VitimaID = @VitimaID"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
        cmd.Parameters.Add(New SqlParameter("@VitimaID", If(VitimaID, String.Empty)))

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function
    Public Shared Function Seleciona_Info_Pertence_Paciente(ByVal OcorrenciaID As String, ByVal VitimaID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select * From PertencesVitima Where OcorrenciaID = @OcorrenciaID and VitimaID = @VitimaID"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
        cmd.Parameters.Add(New SqlParameter("@VitimaID", VitimaID))

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function
    ''' <summary>
    ''' Rewrites one victim's record. The names cross: ComplementoVit goes to Complemento,
    ''' Complemento goes to ReferenciaDS, and OrgaoEmissor is stored as the integer DocumentoTP.
    ''' EstadoID is not a method parameter; it is read from the EstadoID application setting.
    ''' </summary>
    Public Shared Sub Atualiza_Paciente(ByVal OcorrenciaID As String, ByVal VitimaID As String, ByVal Classif_Paciente As String, ByVal Idade As String, _
                                             ByVal IdadeTP As String, ByVal Sexo As String, ByVal PacienteNM As String, ByVal OrgaoEmissor As String, _
                                             ByVal CNS As String, ByVal CPF As String, ByVal Municipio As String, ByVal Bairro As String, ByVal ComplementoVit As String, _
                                             ByVal LogradouroTP As String, ByVal Logradouro As String, ByVal CEP As String, ByVal Numero As String, ByVal Complemento As String, ByVal DocumentoNM As String)

        Dim strSql As New StringBuilder
        Dim agora As DateTime = CDate(Format(Now, "yyyy/MM/dd HH:mm:ss")) 'Formata a data para gravacao no banco
        Dim conn As SqlConnection

        strSql.AppendLine(" Update Vitimas Set VitimaNM = @PacienteNM, ")
        strSql.AppendLine(" DocumentoNM = @DocumentoNM, ")
        strSql.AppendLine(" ClassifVitimaID = @Classif_Paciente, ")
        strSql.AppendLine(" DocumentoTP = @OrgaoEmissor, ")

        ' A non-numeric or empty Idade is written as NULL, and @Idade is added only in the numeric
        ' case so the parameters match the SQL.
        If IsNumeric(Idade) Then
            strSql.AppendLine(" Idade = @Idade, ")
        Else
            strSql.AppendLine(" Idade = NULL, ")
        End If

        strSql.AppendLine(" IdadeTP = @IdadeTP, ")
        strSql.AppendLine(" Sexo = @Sexo, ")
        strSql.AppendLine(" CNS = @CNS, ")
        strSql.AppendLine(" CPF = @CPF, ")
        strSql.AppendLine(" LogradouroTP = @LogradouroTP, ")
        strSql.AppendLine(" Logradouro = @Logradouro, ")
        strSql.AppendLine(" Numero = @Numero, ")
        strSql.AppendLine(" Bairro = @Bairro, ")

        strSql.AppendLine(" Complemento = @ComplementoVit, ")
        strSql.AppendLine(" ReferenciaDS = @Complemento, ")
        strSql.AppendLine(" CEP = @CEP, ")
        strSql.AppendLine(" EstadoID = @EstadoID,")
        strSql.AppendLine(" MunicipioID = @Municipio, ")
        strSql.AppendLine(" RegistroDT = @RegistroDT")
        strSql.AppendLine(" Where OcorrenciaID = @OcorrenciaID ")
        strSql.AppendLine(" and VitimaID = @VitimaID ")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text

            .Parameters.Add("@PacienteNM", SqlDbType.VarChar)
            .Parameters("@PacienteNM").Value = PacienteNM
            .Parameters.Add("@DocumentoNM", SqlDbType.VarChar)
            .Parameters("@DocumentoNM").Value = DocumentoNM
            .Parameters.Add("@Classif_Paciente", SqlDbType.Int)
            ' Convert.ToInt32 on Classif_Paciente, OrgaoEmissor, IdadeTP and VitimaID throws on
            ' non-numeric text before the update runs.
            .Parameters("@Classif_Paciente").Value = Convert.ToInt32(Classif_Paciente)
            .Parameters.Add("@OrgaoEmissor", SqlDbType.Int)
            .Parameters("@OrgaoEmissor").Value = Convert.ToInt32(OrgaoEmissor)

            If IsNumeric(Idade) Then
                .Parameters.Add("@Idade", SqlDbType.Int).Value = Int32.Parse(Idade)
            End If

            .Parameters.Add("@IdadeTP", SqlDbType.Int)
            .Parameters("@IdadeTP").Value = Convert.ToInt32(IdadeTP)
            .Parameters.Add("@Sexo", SqlDbType.VarChar)
            .Parameters("@Sexo").Value = Sexo
            .Parameters.Add("@CNS", SqlDbType.VarChar)
            .Parameters("@CNS").Value = CNS
            .Parameters.Add("@CPF", SqlDbType.VarChar)
            .Parameters("@CPF").Value = CPF
            .Parameters.Add("@LogradouroTP", SqlDbType.VarChar)
            .Parameters("@LogradouroTP").Value = LogradouroTP
            .Parameters.Add("@Logradouro", SqlDbType.VarChar)
            .Parameters("@Logradouro").Value = Logradouro
            .Parameters.Add("@Numero", SqlDbType.VarChar)
            .Parameters("@Numero").Value = Numero
            .Parameters.Add("@Bairro", SqlDbType.VarChar)
            .Parameters("@Bairro").Value = Bairro
            .Parameters.Add("@ComplementoVit", SqlDbType.VarChar)
            .Parameters("@ComplementoVit").Value = ComplementoVit
            .Parameters.Add("@Complemento", SqlDbType.VarChar)
            .Parameters("@Complemento").Value = Complemento
            .Parameters.Add("@CEP", SqlDbType.VarChar)
            .Parameters("@CEP").Value = CEP
            .Parameters.Add("@Municipio", SqlDbType.VarChar)
            .Parameters("@Municipio").Value = Municipio


            .Parameters.Add("@OcorrenciaID", SqlDbType.BigInt)
            .Parameters("@OcorrenciaID").Value = Convert.ToInt64(OcorrenciaID)
            .Parameters.Add("@VitimaID", SqlDbType.Int)
            .Parameters("@VitimaID").Value = Convert.ToInt32(VitimaID)
            ' SmallDateTime stores minutes, so the seconds kept in agora are rounded away.
            .Parameters.Add("@RegistroDT", SqlDbType.SmallDateTime).Value = agora

            .Parameters.Add("@EstadoID", SqlDbType.VarChar).Value = System.Configuration.ConfigurationManager.AppSettings("EstadoID")

            .ExecuteReader(CommandBehavior.CloseConnection)
            conn.Close()
            conn.Dispose()

        End With

    End Sub

    ''' <summary>
    ''' Complaint history with operator names, in no set order. Rows whose operator has no
    ''' OperadoresDados row are dropped by the inner join.
    ''' </summary>
    Public Shared Function Carrega_Inf_Queixa(ByVal OcorrenciaID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT OCORRENCIA_QUEIXA.QUEIXADS, OCORRENCIA_QUEIXA.DTHR, OCORRENCIA_QUEIXA.OPERADORID, OperadoresDados.OperadorNM FROM OCORRENCIA_QUEIXA INNER JOIN OperadoresDados ON OCORRENCIA_QUEIXA.OPERADORID = OperadoresDados.OperadorID WHERE OCORRENCIAID=@OcorrenciaID "
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", If(OcorrenciaID, String.Empty)))
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Function Carrega_Inf_Vitima(ByVal OcorrenciaID As String, ByVal vitimaID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT  Vitimas.VitimaNM, Vitimas.VitimaId, Vitimas.Sexo,Idade,IdadeTP FROM Vitimas WHERE OcorrenciaID = @OcorrenciaID and VitimaID = @vitimaID"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", OcorrenciaID))
        cmd.Parameters.Add(New SqlParameter("@vitimaID", vitimaID))
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    Public Shared Sub Atualiza_Vitima_Aval_Orienta(ByVal PacienteNM As String, ByVal idade As String, ByVal idadeTP As String, ByVal sexo As String, ByVal ocorrenciaId As String, ByVal vitimaID As String)

        Dim conn As SqlConnection
        Dim strSql As New StringBuilder
        strSql.AppendLine(" UPDATE Vitimas SET VitimaNM= @PacienteNM, ")

        If IsNumeric(idade) Then
            strSql.AppendLine(" Idade= @idade, ")
        Else
            strSql.AppendLine(" Idade= NULL, ")
        End If

        strSql.AppendLine(" IdadeTP= @idadeTP, Sexo= @sexo ")
        strSql.AppendLine(" WHERE VitimaID = @vitimaID AND OcorrenciaID= @ocorrenciaId ")

        conn = Conexao.AbreConexao()
        With New SqlClient.SqlCommand(strSql.ToString, conn)
            .CommandType = CommandType.Text
            .Parameters.Add("@PacienteNM", SqlDbType.VarChar).Value = PacienteNM

            If IsNumeric(idade) Then
                .Parameters.Add("@idade", SqlDbType.Int).Value = idade
            End If

            .Parameters.Add("@idadeTP", SqlDbType.Int).Value = idadeTP
            .Parameters.Add("@sexo", SqlDbType.VarChar).Value = sexo
            .Parameters.Add("@vitimaID", SqlDbType.Int).Value = Convert.ToInt32(vitimaID)
            .Parameters.Add("@ocorrenciaId", SqlDbType.BigInt).Value = Convert.ToInt64(ocorrenciaId)
            .ExecuteReader(CommandBehavior.CloseConnection)
            conn.Close()
        End With

    End Sub


    '    ***** Solicitacao de Equipes, Veiculo, Ambulancias
#Region "Solicitacao de Equipes, Veiculo, Ambulancias"

    ''' <summary>
    ''' Next vehicle-request sequence for the occurrence: the highest VeiculoSEQ plus one, or 1 when
    ''' none exists. For example, existing 1, 2 and 3 give 4.
    ''' </summary>
    Public Shared Function busca_VeiculoSEQ(ByVal ocorrenciaID As String) As Integer

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Select VeiculoSEQ From FORMEQUIPE_SolicitacaoVeiculo Where OcorrenciaID =@ocorrenciaID ORDER BY VeiculoSEQ DESC"
        cmd.Parameters.Add(New SqlParameter("@ocorrenciaID", If(ocorrenciaID, String.Empty)))

        Dim dt As DataTable = Acesso_Dados.ExecuteReader(cmd)

        Dim veic As Integer

        If dt.Rows.Count > 0 Then
            veic = CInt(dt.Rows(0)("veiculoSEQ")) + 1
        Else
            veic = 1
        End If

        dt.Clear()

        Return veic

    End Function

    ''' <summary>
    ''' Inserts a vehicle request with the application clock written into the SQL text. mensagemDS
    ''' is cut to its first 255 characters by Mid.
    ''' </summary>
    Public Shared Function insere_solicitacao(ByVal ocorrenciaID As String, veiculoTP As String, veiculoseq As String, mensagemDS As String, operadorID As String, _
                                              statusEnvio As String) As Integer

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Insert into FORMEQUIPE_SolicitacaoVeiculo (OcorrenciaID, VeiculoTP, VeiculoSEQ, MensagemDS , RegistroDT, OperadorID, StatusEnvio) values (@ocorrenciaID,@veiculoTP,@veiculoseq,@mensagemDS,'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', @operadorID, @statusEnvio)"
        cmd.Parameters.Add(New SqlParameter("@ocorrenciaID", ocorrenciaID))
        cmd.Parameters.Add(New SqlParameter("@veiculoTP", If(veiculoTP, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@veiculoseq", If(veiculoseq, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@mensagemDS", If(Mid(mensagemDS, 1, 255), String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@operadorID", If(operadorID, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@statusEnvio", If(statusEnvio, String.Empty)))
        Return Acesso_Dados.ExecuteNoneQuery(cmd)

    End Function

    ''' <summary>
    ''' Inserts one HISTORICO_DECISAO_GESTORA row with STATUS 'N' per victim of the occurrence, all
    ''' in one batch that still begins with the victim SELECT. The decision and destination share
    ''' usuarioID and the formatted clock time. With no victims, only the SELECT runs.
    ''' </summary>
    Public Shared Sub insere_decisao_tecnica_envioVeic(ByVal ocorrenciaID As String, ByVal usuarioID As String, ByVal decisaoID As String, destinoID As String)

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT VITIMAID FROM VITIMAS WHERE OCORRENCIAID=@ocorrenciaID"
        cmd.Parameters.Add(New SqlParameter("@ocorrenciaID", ocorrenciaID))

        Dim dt As DataTable = Acesso_Dados.ExecuteReader(cmd)

        For i As Integer = 0 To dt.Rows.Count - 1
            cmd.CommandText = cmd.CommandText & " Insert into HISTORICO_DECISAO_GESTORA (OCORRENCIAID, VITIMAID, DECISAO_GESTORAID, OPERADORID_DECISAO_GESTORAID, DTHR_DECISAO_GESTORAID, DESTINOID, OPERADORID_DESTINOID, DTHR_DESTINOID, STATUS) values (@ocorrenciaID," & dt.Rows(i)("vitimaID") & ",@decisaoID,@usuarioID," & "'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', @destinoID,@usuarioID," & "'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', " & "'" & "N" & "'" & ")"
        Next
        ' Parameters are added after the loop; @ocorrenciaID is already present from the SELECT
        ' and is shared by every INSERT.
        cmd.Parameters.Add(New SqlParameter("@decisaoID", If(decisaoID, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@usuarioID", If(usuarioID, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@destinoID", If(destinoID, String.Empty)))
        dt.Clear()
        Acesso_Dados.ExecuteNoneQuery(cmd)

    End Sub

    ''' <summary>
    ''' Sets RISCOCOD and the operator in one update; the risk code is passed as received, including
    ''' an empty string.
    ''' </summary>
    Public Shared Sub AtualizaOcorrencia(ByVal ocorrenciaID As String, ByVal riscoCOD As String, ByVal usuarioID As String)

        Dim riscoCODAUX As String = ""
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()

        If riscoCOD <> "" Then
            riscoCODAUX = "'" & riscoCOD & "'"
        End If

        cmd.CommandText = "Update Ocorrencia Set RISCOCOD = @riscoCOD, OperadorID = @usuarioID  Where OcorrenciaID = @ocorrenciaID"
        cmd.Parameters.Add(New SqlParameter("@riscoCOD", riscoCOD))
        cmd.Parameters.Add(New SqlParameter("@usuarioID", usuarioID))
        cmd.Parameters.Add(New SqlParameter("@ocorrenciaID", ocorrenciaID))

        Acesso_Dados.ExecuteNoneQuery(cmd)

    End Sub

#End Region

    ' Criadas em 30/08/2017
#Region "Insere_Avaliacao_Medica"

    ''' <summary>
    ''' DTHR comes from the database server's getdate(), not from the application clock used by most
    ''' other writes here.
    ''' </summary>
    Public Shared Sub Insere_Avaliacao_Medica(ByVal ocorrenciaID As String, ByVal strAvaliacao As String, ByVal usuarioID As String, vitimaID As String)

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Insert into OCORRENCIA_AVALIACAO_INICIAL( OCORRENCIAID,AVALICAO,DTHR,OPERADORID,VITIMAID) values(@ocorrenciaID, @strAvaliacao, getdate(), @usuarioID, @vitimaID)"
        cmd.Parameters.Add(New SqlParameter("@ocorrenciaID", If(ocorrenciaID, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@strAvaliacao", If(strAvaliacao, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@usuarioID", If(usuarioID, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@vitimaID", If(vitimaID, String.Empty)))

        Acesso_Dados.ExecuteNoneQuery(cmd)

    End Sub

    ''' <summary>
    ''' Evaluations filtered only by VITIMAID, newest first. Rows whose operator has no
    ''' OperadoresDados row are dropped by the inner join.
    ''' </summary>
    Public Shared Function Busca_Avaliacao_Medica(ByVal vitimaID As String) As DataTable

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT OCORRENCIA_AVALIACAO_INICIAL.OPERADORID, OCORRENCIA_AVALIACAO_INICIAL.DTHR, OCORRENCIA_AVALIACAO_INICIAL.AVALICAO, " & _
                          "OperadoresDados.OperadorNM FROM OCORRENCIA_AVALIACAO_INICIAL INNER JOIN OperadoresDados ON " & _
                          "OCORRENCIA_AVALIACAO_INICIAL.OPERADORID = OperadoresDados.OperadorID " & _
                          "WHERE OCORRENCIA_AVALIACAO_INICIAL.VITIMAID=@vitimaID order by OCORRENCIA_AVALIACAO_INICIAL.DTHR desc"
        cmd.Parameters.Add(New SqlParameter("@vitimaID", If(vitimaID, String.Empty)))

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

#End Region

    '23102017
    Public Shared Function Busca_Tempo_Oco(ByVal ocorrenciaID As String) As DataTable

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        ' DTHR is the creation time Reg_Ocorrencia stores.
        cmd.CommandText = "select DTHR from Ocorrencia (nolock) where ocorrenciaID = @ocorrenciaID"
        cmd.Parameters.Add(New SqlParameter("@ocorrenciaID", ocorrenciaID))

        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Shared Function busca_Senha(ByVal usuarioID As String) As DataTable
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "SELECT Senha From OperadoresDados WHERE OperadorID=@usuarioID"
        cmd.Parameters.Add(New SqlParameter("@usuarioID", If(usuarioID, String.Empty)))
        Return Acesso_Dados.ExecuteReader(cmd)
    End Function

    ''' <summary>
    ''' Overwrites Senha with the text as received; when usuarioID matches no operator, the update
    ''' changes no row.
    ''' </summary>
    Public Shared Function altera_Senha(ByVal usuarioID As String, ByVal str_NovaSenha As String) As Integer

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        cmd.CommandText = "Update OperadoresDados Set Senha = @str_NovaSenha where OperadorID= @usuarioID"
        cmd.Parameters.Add(New SqlParameter("@str_NovaSenha", If(str_NovaSenha, String.Empty)))
        cmd.Parameters.Add(New SqlParameter("@usuarioID", If(usuarioID, String.Empty)))
        Return Acesso_Dados.ExecuteNoneQuery(cmd)

    End Function

    Public Shared Function Verifica_Bloqueio_Ocorrencia(ByVal strOcorrenciaID As String, ByVal stroperadorID As String) As DataTable

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        ' Open, unread position rows of the occurrence, newest OrigemDTHR first.
        cmd.CommandText = "select * from PosicaoOcorrencias where OcorrenciaID= @OcorrenciaID and destinoDTHR is null and LeituraDTHR is null order by OrigemDTHR desc"
        cmd.Parameters.Add(New SqlParameter("@OcorrenciaID", strOcorrenciaID))
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

    Public Shared Sub atualiza_flag_regulacao(ByVal ocorrenciaID As String)
        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        ' Sets the Regulado flag that Seleciona_Dados_Ocorrencia reads back.
        cmd.CommandText = "UPDATE OCORRENCIA SET REGULADO=1 WHERE OCORRENCIAID=@ocorrenciaID"
        cmd.Parameters.Add(New SqlParameter("@ocorrenciaID", ocorrenciaID))
        Acesso_Dados.ExecuteNoneQuery(cmd)
    End Sub

    Public Shared Function busca_dados_upa(ByVal unidadeID As String) As DataTable

        Dim cmd As DbCommand = Acesso_Dados.CreateCommand()
        ' ENDERECO concatenates type, street, number, neighbourhood and municipality. With SQL
        ' Server's default CONCAT_NULL_YIELDS_NULL, a single NULL part, such as a unit with no
        ' matching municipality, makes the whole sum NULL, and ISNULL turns it into an empty
        ' string.
        cmd.CommandText = "SELECT UNIDADEDS, ISNULL((L.LOGRADOURO + ' ' + UD.LOGRADOURO + ', ' + NUMERO + ' ' + BAIRRO + ' - ' + M.Municipio),'') AS ENDERECO" & _
                          " FROM UNIDADESDESTINO UD (NOLOCK)" & _
                          " LEFT JOIN TBS_TP_Logradouro L (NOLOCK)" & _
                          " ON L.COD = UD.LOGRADOUROTP" & _
                          " LEFT JOIN dbo.TBS_Municipios_IBGE M (NOLOCK)" & _
                          " ON M.Cod_Municipio = UD.MunicipioID" & _
                          " WHERE UD.UNIDADECOD=@unidadeID"
        cmd.Parameters.Add(New SqlParameter("@unidadeID", unidadeID))
        Return Acesso_Dados.ExecuteReader(cmd)

    End Function

End Class
