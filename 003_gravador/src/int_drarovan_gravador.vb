' Builds a tag string that identifies an occurrence, an operator and the CNES code, and picks its
' format from a one-letter process code: "I" for entry, "F" for finalization, "L" for login, and
' "[00]" for anything else. drarovan_gravador is the entry point. The Busca_ functions each build
' a command with Acesso_Dados.CreateCommand, bind a string parameter with AddParametro and return
' rows from ExecuteReader. Every lookup result is read through Rows(0), so a query that returns no
' row raises an exception that reaches the caller.
Imports System.Data
Imports System.Data.Common
Imports gravador.Acesso_Dados
Public Class int_drarovan_gravador

    Public Shared Function drarovan_gravador(ByVal ocorrenciaID As String, ByVal operadorID As String, ByVal processo As String, ByVal IP_Local As String, ByVal inicioOco As String) As String
        Dim drarovanCNES As String
        Dim strMacAdder As String
        Dim dtInfoOco As DataTable
        Dim dtParam As DataTable
        Dim dtOper As DataTable
        Dim pCodIBGE As String = ""
        dtParam = Busca_Codigo_CNES()
        ' The CNES value is left-padded to 10 characters and the operator ID to 4, and only the
        ' rightmost characters are kept. For example, valor "1234567" and operator "12" give
        ' "0001234567" + "0012" = "00012345670012", while operator "12345" is cut to "2345".
        drarovanCNES = (Right("0000000000" & Trim(dtParam.Rows(0)("valor").ToString), 10)) & Right("0000" & operadorID, 4)
        strMacAdder = "drarovan-garvezo - " & drarovanCNES

        If processo = "I" Then ' drarovan para Entrada
            'Para Ocorrencias nao geradas normalmente ( Forçada na fila )
            Dim strOco_ano, strOco_mes, strOco_dia, strOco_hora, strOco_min, strOco_sec As String
            ' inicioOco is a String compared with the number 0, so Visual Basic converts it to a
            ' number: "0" takes the latest-stage lookup and any other number takes Busca_DTHR_OCO.
            If inicioOco = 0 Then
                ' An ID starting with "F" skips the database lookup; the timestamp parts become
                ' question marks and the "F" is dropped, keeping at most the next 10 characters.
                If Mid(ocorrenciaID, 1, 1) = "F" Then
                    strOco_dia = "??"
                    strOco_mes = "??"
                    strOco_ano = "????"
                    strOco_hora = "??"
                    strOco_min = "??"
                    strOco_sec = "??"
                    ocorrenciaID = Mid(ocorrenciaID, 2, 10)
                Else
                    dtInfoOco = Busca_DTHR_Etapa_Abertura(ocorrenciaID)
                    ' The value is turned into text and then parsed back to Date using the current
                    ' culture's date format.
                    Dim dtBusca_OCO As Date = dtInfoOco.Rows(0)("origemdthr").ToString
                    strOco_dia = Right("00" & Microsoft.VisualBasic.Day(dtBusca_OCO), 2)
                    strOco_mes = Right("00" & Microsoft.VisualBasic.Month(dtBusca_OCO), 2)
                    strOco_ano = Right("0000" & Microsoft.VisualBasic.Year(dtBusca_OCO), 4)
                    strOco_hora = Right("00" & Microsoft.VisualBasic.Hour(dtBusca_OCO), 2)
                    strOco_min = Right("00" & Microsoft.VisualBasic.Minute(dtBusca_OCO), 2)
                    strOco_sec = Right("00" & Microsoft.VisualBasic.Second(dtBusca_OCO), 2)
                End If
            Else
                dtInfoOco = Busca_DTHR_OCO(ocorrenciaID)
                Dim dtBusca_OCO As Date = dtInfoOco.Rows(0)("origemDTHR")
                dtInfoOco.Clear()
                strOco_dia = Right("00" & Microsoft.VisualBasic.Day(dtBusca_OCO), 2)
                strOco_mes = Right("00" & Microsoft.VisualBasic.Month(dtBusca_OCO), 2)
                strOco_ano = Right("0000" & Microsoft.VisualBasic.Year(dtBusca_OCO), 4)
                strOco_hora = Right("00" & Microsoft.VisualBasic.Hour(dtBusca_OCO), 2)
                strOco_min = Right("00" & Microsoft.VisualBasic.Minute(dtBusca_OCO), 2)
                strOco_sec = Right("00" & Microsoft.VisualBasic.Second(dtBusca_OCO), 2)
            End If
            'Fim de Ocorrencia nao geradas normalmente
            strMacAdder = strMacAdder & " [ocorrenciaid=" & ocorrenciaID & "_" & strOco_ano & strOco_mes & strOco_dia & strOco_hora & strOco_min & strOco_sec & "_" & drarovanCNES & "_" & inicioOco & "]"
            Dim Pos1 As Integer
            Dim Pos2 As Integer
            ' IndexOf is zero-based, so adding 2 gives the one-based Mid position just after "=".
            ' The length Len - Pos1 stops one character before the end, so pCodIBGE is the text
            ' between "=" and the closing "]". For example, in "a [x=12]" the "=" is at index 4,
            ' so Pos1 = 6 and Pos2 = 2, and Mid returns "12".
            Pos1 = strMacAdder.IndexOf("=")
            Pos1 = Pos1 + 2
            Pos2 = Len(strMacAdder) - Pos1
            pCodIBGE = Mid(strMacAdder, Pos1, Pos2)
        ElseIf processo = "F" Then ' drarovan de finalizacao
            Dim strOco_ano, strOco_mes, strOco_dia, strOco_hora, strOco_min, strOco_sec As String
            ' An empty occurrence ID is accepted here. It gives an all-zero timestamp, a blank
            ' type and place, and no operator name.
            If ocorrenciaID <> "" Then
                If Mid(ocorrenciaID, 1, 1) = "F" Then
                    strOco_dia = "??"
                    strOco_mes = "??"
                    strOco_ano = "????"
                    strOco_hora = "??"
                    strOco_min = "??"
                    strOco_sec = "??"
                    ocorrenciaID = Mid(ocorrenciaID, 2, 10)
                Else
                    ' Only stages that have both destinodthr and leituradthr set are considered,
                    ' so an occurrence without such a stage returns no row.
                    dtInfoOco = Busca_DTHR_Etapa(ocorrenciaID)
                    Dim dtBusca_OCO As Date = dtInfoOco.Rows(0)("origemdthr").ToString
                    strOco_dia = Right("00" & Microsoft.VisualBasic.Day(dtBusca_OCO), 2)
                    strOco_mes = Right("00" & Microsoft.VisualBasic.Month(dtBusca_OCO), 2)
                    strOco_ano = Right("0000" & Microsoft.VisualBasic.Year(dtBusca_OCO), 4)
                    strOco_hora = Right("00" & Microsoft.VisualBasic.Hour(dtBusca_OCO), 2)
                    strOco_min = Right("00" & Microsoft.VisualBasic.Minute(dtBusca_OCO), 2)
                    strOco_sec = Right("00" & Microsoft.VisualBasic.Second(dtBusca_OCO), 2)
                    dtInfoOco.Clear()
                End If
            Else
                strOco_dia = "00"
                strOco_mes = "00"
                strOco_ano = "0000"
                strOco_hora = "00"
                strOco_min = "00"
                strOco_sec = "00"
            End If
            dtParam = Busca_Codigo_CNES()
            drarovanCNES = (Right("0000000000" & Trim(dtParam.Rows(0)("valor").ToString), 10)) & Right("0000" & operadorID, 4)
            ' Segmentação (Municipio, Tipo de ocorrencia e Operador) 
            Dim PsegTPOC As String
            Dim PsegMUN As String
            Dim PsegOPER As String = Nothing
            If ocorrenciaID <> "" Then
                ' For an "F"-prefixed ID, this lookup uses the ID with the "F" removed. The inner
                ' joins in Busca_Info_OCO mean that the occurrence's type and municipality rows
                ' must also exist.
                dtInfoOco = Busca_Info_OCO(ocorrenciaID)
                PsegTPOC = dtInfoOco.Rows(0)("LigacaoTPDS").ToString
                PsegMUN = dtInfoOco.Rows(0)("Municipio").ToString
                dtInfoOco.Clear()
                dtOper = Busca_Operador_Nome(operadorID)
                ' PsegOPER keeps its Nothing value when the ID is empty, and Nothing is
                ' concatenated as empty text in the tag below.
                PsegOPER = dtOper.Rows(0)("OperadorNM").ToString
            Else
                PsegTPOC = ""
                PsegMUN = ""
            End If
            ' Replaces the whole tag built so far. In this format the last field of OCORRENCIAID
            ' is always "_0", and the type, place and operator name follow as bracketed segments.
            strMacAdder = "drarovan-garvezo - " & drarovanCNES & "[F][OCORRENCIAID=" & ocorrenciaID & "_" & strOco_ano & strOco_mes & strOco_dia & strOco_hora & strOco_min & strOco_sec & "_" & drarovanCNES & "_0]" & "[tipo=" & PsegTPOC & "][local=" & PsegMUN & "][operadornm=" & PsegOPER & "]"
        ElseIf processo = "L" Then ' drarovan para login
            dtParam = Busca_Codigo_CNES()
            ' A login tag carries only the prefix and the padded CNES and operator digits, for
            ' example "drarovan-garvezo - 00012345670012".
            strMacAdder = "drarovan-garvezo - " & Right("0000000000" & Trim(dtParam.Rows(0)("valor").ToString), 10) & Right("0000" & operadorID, 4)
        Else
            strMacAdder = "[00]"
        End If
        drarovan_gravador = strMacAdder
        Return drarovan_gravador
    End Function

    ''' <summary>
    ''' The value is always bound as a string, so the provider and database do any type conversion.
    ''' The name must match the placeholder used in CommandText.
    ''' </summary>
    Private Shared Sub AddParametro(ByVal command As DbCommand, ByVal nome As String, ByVal valor As String)
        Dim parametro As DbParameter = command.CreateParameter()
        parametro.ParameterName = nome
        parametro.Value = valor
        command.Parameters.Add(parametro)
    End Sub

    Public Shared Function Busca_DTHR_OCO(ByVal OcorrenciaID As String) As DataTable
        Dim command As DbCommand
        command = CreateCommand()
        ' With no ORDER BY, TOP 1 returns whichever matching row the database yields first,
        ' whereas the two Etapa queries take the latest origemdthr.
        command.CommandText = ("SELECT top 1 origemDTHR FROM PosicaoOcorrencias WHERE OCORRENCIAID = @OcorrenciaID")
        AddParametro(command, "@OcorrenciaID", OcorrenciaID)

        Return ExecuteReader(command)
    End Function
    Public Shared Function Busca_Operador_Nome(ByVal operadorID As String) As DataTable
        Dim command As DbCommand
        command = CreateCommand()
        command.CommandText = ("SELECT OperadorNM, ProfisionalTP FROM OperadoresDados WHERE OperadorID = @OperadorID")
        AddParametro(command, "@OperadorID", operadorID)

        Return ExecuteReader(command)
    End Function
    Public Shared Function Busca_Info_OCO(ByVal OcorrenciaID As String) As DataTable
        Dim command As DbCommand
        command = CreateCommand()
        command.CommandText = ("SELECT LTP.LigacaoTPDS, IBGE.Municipio FROM OCORRENCIA oco (nolock) inner join LigacaoTP LTP (nolock) on LTP.LigacaoTPID =  oco.LigacaoTPID inner join TBS_Municipios_IBGE IBGE on IBGE.Cod_Municipio = oco.MunicipioID   WHERE OCORRENCIAID = @OcorrenciaID")
        AddParametro(command, "@OcorrenciaID", OcorrenciaID)

        Return ExecuteReader(command)
    End Function
    Public Shared Function Busca_Codigo_CNES() As DataTable
        Dim command As DbCommand
        command = CreateCommand()
        ' Callers read the column as "valor"; DataTable column lookup falls back to
        ' case-insensitive matching and finds Valor. If several rows share the key, only the first
        ' row is used.
        command.CommandText = ("SELECT Valor FROM ParametrosSistema WHERE chave = 'CODIGO-CNES'")

        Return ExecuteReader(command)
    End Function
    Public Shared Function Busca_DTHR_Etapa(ByVal Str_ocorrenciaID As String) As DataTable
        Dim command As DbCommand
        command = CreateCommand()
        command.CommandText = ("SELECT top 1 origemDTHR FROM PosicaoOcorrencias WHERE ocorrenciaID = @OcorrenciaID and destinodthr is not null and leituradthr is not null order by origemdthr desc")
        AddParametro(command, "@OcorrenciaID", Str_ocorrenciaID)

        Return ExecuteReader(command)
    End Function
    Public Shared Function Busca_DTHR_Etapa_Abertura(ByVal Str_ocorrenciaID As String) As DataTable
        Dim command As DbCommand
        command = CreateCommand()
        ' Takes the latest position whether or not its destination and read times are set, unlike
        ' Busca_DTHR_Etapa.
        command.CommandText = ("SELECT top 1 origemDTHR FROM PosicaoOcorrencias WHERE ocorrenciaID = @OcorrenciaID order by origemdthr desc")
        AddParametro(command, "@OcorrenciaID", Str_ocorrenciaID)

        Return ExecuteReader(command)
    End Function
End Class
