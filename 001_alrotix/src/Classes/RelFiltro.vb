' Supplies the filter lists for report screens: municipalities, vehicle types, vehicles, operator
' profiles, operators, teams, reasons, occurrence types and genders. Most are limited to finished
' occurrences or active TEMPO_RESPOSTA records within a date window. DtInicioPadrao and
' DtFinalPadrao give a default half-year window, and geraDataFinal derives an end date string from
' a chosen start. Most loaders open a connection from Conexao.AbreConexao, run a DISTINCT query
' and pass CommandBehavior.CloseConnection so that closing the reader releases the connection;
' CarregaTiposVeiculo goes through Acesso_Dados instead. Tables are loaded only when the reader
' has rows, so an empty result has no columns unless they were added beforehand.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions
Namespace Classes
Public Class RelFiltro
    ''' <summary>
    ''' Lists, by IBGE code and name ordered by name, the municipalities of occurrences finished
    ''' between dtInicio and dtFinal. When saiVeiculo is True, only occurrences with a movement
    ''' whose SaidaBaseDT is set count.
    ''' </summary>
    Friend Shared Function CarregaMunicipios(ByVal dtInicio As DateTime, ByVal dtFinal As DateTime, ByVal saiVeiculo As Boolean) As DataTable

        ' Recupera municipios de ocorrencias
        Dim CnDados As SqlConnection
        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As New DataTable

        sSQL = " SELECT DISTINCT TBS_Municipios_IBGE.Cod_Municipio, TBS_Municipios_IBGE.Municipio " & _
               " FROM         Ocorrencia INNER JOIN " & _
               " TBS_Municipios_IBGE ON Ocorrencia.MunicipioID = TBS_Municipios_IBGE.Cod_Municipio "
        ' The join and the SaidaBaseDT condition below are added under the same flag, because the
        ' condition refers to the joined table.
        If saiVeiculo = True Then
            sSQL += " INNER JOIN OcorrenciaMovimentacao ON Ocorrencia.OcorrenciaID = OcorrenciaMovimentacao.OcorrenciaID "
        End If
        ' Both bounds are inclusive, which is why the default window ends at 23:59:59.
        sSQL += " WHERE     (Ocorrencia.OcorrenciaFinalDT IS NOT NULL) " & _
                " AND (Ocorrencia.OcorrenciaFinalDT >= @DtInicial) " & _
                " AND (Ocorrencia.OcorrenciaFinalDT <= @DtFinal) "
        If saiVeiculo = True Then
            sSQL += " AND (OcorrenciaMovimentacao.SaidaBaseDT IS NOT NULL) "
        End If

        sSQL += " ORDER BY TBS_Municipios_IBGE.Municipio "

        CnDados = Conexao.AbreConexao()
        cmdPesquisa = New SqlCommand(sSQL, CnDados)
        cmdPesquisa.CommandType = CommandType.Text

        cmdPesquisa.Parameters.Add("@DtInicial", SqlDbType.DateTime)
        cmdPesquisa.Parameters("@DtInicial").Value = dtInicio
        cmdPesquisa.Parameters.Add("@DtFinal", SqlDbType.DateTime)
        cmdPesquisa.Parameters("@DtFinal").Value = dtFinal


        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)

        If cDados.HasRows = True Then
            aDados.Load(cDados)
        End If
        cDados.Close()
        Return aDados
    End Function


    ''' <summary>
    ''' Start of the current half-year: the first of January in months 1 to 6, otherwise the first
    ''' of July, at 00:00:01.
    ''' </summary>
    Public Shared Function DtInicioPadrao() As DateTime
        Dim dtInicio As DateTime
        If DateTime.Now.Month < 7 Then
            ' The strings are written day first, so Convert.ToDateTime reads them as intended only
            ' when the current culture puts the day before the month.
            dtInicio = Convert.ToDateTime("01/01/" + DateTime.Now.Year.ToString() + " 00:00:01")
        Else
            dtInicio = Convert.ToDateTime("01/07/" + DateTime.Now.Year.ToString() + " 00:00:01")
        End If
        Return dtInicio
    End Function

    ''' <summary>
    ''' End of the current half-year, paired with DtInicioPadrao: the thirtieth of June or the
    ''' thirty-first of December at 23:59:59, so the pair covers the whole half inclusively.
    ''' </summary>
    Public Shared Function DtFinalPadrao() As DateTime
        Dim dtFinal As DateTime
        If DateTime.Now.Month < 7 Then
            dtFinal = Convert.ToDateTime("30/06/" + DateTime.Now.Year.ToString() + " 23:59:59")
        Else
            dtFinal = Convert.ToDateTime("31/12/" + DateTime.Now.Year.ToString() + " 23:59:59")
        End If
        Return dtFinal
    End Function

    ''' <summary>
    ''' Builds a day-first end date string with time 23:59:59 from a start date string. With dtType
    ''' "mes" the result is the last day of the month five months later; with any other value it is
    ''' fourteen days ahead.
    ''' </summary>
    Public Shared Function geraDataFinal(ByVal dtInicial As String, ByVal dtType As String) As String
        Dim dataInicial As DateTime = Convert.ToDateTime(dtInicial)
        Dim year As Integer = dataInicial.Year
        Dim month As Integer = dataInicial.Month
        Dim day As Integer = dataInicial.Day
        Dim cont_day As Integer
        If (dtType = "mes") Then
            ' Months past December wrap into the next year. A start in month 8 gives 13, which
            ' becomes month 1 of the following year, and cont_day becomes that month's day count,
            ' 31.
            If (month + 5 > 12) Then
                cont_day = month + 5 - 12
                year = year + 1
                month = cont_day
                cont_day = DateTime.DaysInMonth(year, month)
            Else
                month = month + 5
                cont_day = DateTime.DaysInMonth(year, month)
            End If

        Else
            Dim dayMonth As Integer = DateTime.DaysInMonth(year, month)
            ' Going fourteen days past the month's end wraps into the next month. Day 20 of a
            ' 31-day month gives 34, so cont_day is 3 and the month advances by one, rolling from
            ' December into January of the next year.
            If (day + 14 > dayMonth) Then
                cont_day = day + 14 - dayMonth
                If (month + 1 > 12) Then
                    year = year + 1
                    month = month + 1 - 12
                Else
                    month = month + 1
                End If

            Else
                ' Otherwise only the day moves; day 10 becomes day 24 of the same month.
                cont_day = day + 14
            End If

        End If

        ' Pads day and month to two digits, so day 3 of month 2 gives "03/02/" followed by the
        ' year and the end-of-day time.
        Return (IIf((cont_day < 10), "0" + cont_day.ToString(), cont_day.ToString()) & "/" & IIf((month < 10), "0" + month.ToString(), month.ToString()) & "/" & year).ToString() + " 23:59:59"
    End Function
    '''<summary> Busca todos os Municipios em uso pelo sistema.
    ''' </summary>
    Friend Shared Function CarregaMunicipios() As DataTable

        ' Recupera municipios de ocorrencias
        Dim CnDados As SqlConnection
        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As New DataTable

        ' Unlike the dated overload, no date or finished filter applies: every municipality with
        ' at least one occurrence is listed.
        sSQL = " SELECT DISTINCT TBS_Municipios_IBGE.Cod_Municipio, TBS_Municipios_IBGE.Municipio" & _
               " FROM Ocorrencia INNER JOIN TBS_Municipios_IBGE ON Ocorrencia.MunicipioID = TBS_Municipios_IBGE.Cod_Municipio" & _
               " ORDER BY TBS_Municipios_IBGE.Municipio "

        CnDados = Conexao.AbreConexao()
        cmdPesquisa = New SqlCommand(sSQL, CnDados)
        cmdPesquisa.CommandType = CommandType.Text

        Try
            cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)

            If cDados.HasRows = True Then
                aDados.Load(cDados)
            End If
        Finally
            ' The Finally close releases the connection even when ExecuteReader or Load throws.
            CnDados.Close()
        End Try
        Return aDados
    End Function

    '''<summary> Busca todos os tipos de veículos em uso pelo sistema.
    ''' </summary>
    Friend Shared Function CarregaTiposVeiculo() As DataTable

        Dim sSQL As String
        Dim cmdPesquisa As DbCommand

        ' The four excluded codes are the ones CarregaVeiculos adds back when USA or USB is
        ' chosen.
        sSQL = " SELECT DISTINCT VeiculosTP.VeiculoTP, VeiculosTP.VeiculoDS " & _
                " FROM Veiculos INNER JOIN VeiculosTP ON Veiculos.VeiculoTP = VeiculosTP.VeiculoTP " & _
                " WHERE VeiculosTP.VeiculoTP NOT IN ('VIT', 'VTI', 'VIR', 'AVI') " & _
                " ORDER BY VeiculoDS "

        cmdPesquisa = Acesso_Dados.CreateCommand()
        cmdPesquisa.CommandText = sSQL

        ' Returns the table Acesso_Dados.ExecuteReader builds from the command; no connection is
        ' handled here.
        Return Acesso_Dados.ExecuteReader(cmdPesquisa)
    End Function

    ''' <summary>
    ''' Lists distinct professional types of operators that have at least one OperadoresLogs entry,
    ''' with no date filter and no ordering.
    ''' </summary>
    Friend Shared Function CarregaPerfilOperadores() As DataTable
        Dim sSQL As New StringBuilder
        Dim cnDados As SqlConnection
        Dim sqlComando As SqlCommand
        Dim cDados As SqlDataReader
        Dim dtDados As New DataTable

        sSQL.Append(" SELECT DISTINCT ")
        sSQL.Append(" ProfissionalTP.ProfissionalTP, ")
        sSQL.Append(" ProfissionalTP.ProfissionalDS ")
        sSQL.Append(" FROM OperadoresLogs INNER JOIN")
        sSQL.Append(" OperadoresDados ON OperadoresLogs.OperadorID = OperadoresDados.OperadorID INNER JOIN ")
        sSQL.Append(" ProfissionalTP ON OperadoresDados.ProfisionalTP = ProfissionalTP.ProfissionalTP ")

        cnDados = Conexao.AbreConexao
        sqlComando = New SqlCommand(sSQL.ToString(), cnDados)
        sqlComando.CommandType = CommandType.Text
        cDados = sqlComando.ExecuteReader(CommandBehavior.CloseConnection)

        If cDados.HasRows = True Then
            dtDados.Load(cDados)
        End If
        cDados.Close()
        Return dtDados

    End Function

    '''<summary> Busca todos os veículos atendidos pela ambulância em uso pelo sistema.
    ''' </summary>
    Friend Shared Function CarregaVeiculos(ByVal VTipo As String, ByVal municipiosIn As String, ByVal DtInicio As DateTime, ByVal DtFinal As DateTime) As DataTable

        Dim CnDados As SqlConnection
        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As New DataTable

        ' Vehicles that served on a team for an occurrence finished inside the inclusive window,
        ' optionally narrowed below by type and municipality.
        sSQL = " SELECT  DISTINCT  Veiculos.VeiculoID, Veiculos.VeiculoDS " & _
               " FROM         Veiculos INNER JOIN " & _
               " FORMEQUIPE_OcorrenciaVeiculoProfissional ON Veiculos.VeiculoID = FORMEQUIPE_OcorrenciaVeiculoProfissional.VeiculoID INNER JOIN " & _
               " Ocorrencia ON FORMEQUIPE_OcorrenciaVeiculoProfissional.OcorrenciaID = Ocorrencia.OcorrenciaID " & _
               " WHERE     (Ocorrencia.OcorrenciaFinalDT IS NOT NULL) " & _
               " AND (Ocorrencia.OcorrenciaFinalDT >= @DtInicial)" & _
               " AND  (Ocorrencia.OcorrenciaFinalDT <= @DtFinal)"
        ' "0" means any type. Single quotes are doubled first. USA and USB are then widened by
        ' closing and reopening quotes, so "USB" ends up as the list 'USB', 'VTI', 'VIT' once
        ' wrapped below.
        If VTipo <> "0" Then
            VTipo = Replace(VTipo, "'", "''")
            If VTipo = "USA" Then
                VTipo = "USA', 'AVI', 'VIR"
            End If
            If VTipo = "USB" Then
                VTipo = "USB', 'VTI', 'VIT"
            End If
            sSQL = sSQL & " AND (VeiculoTP in ('" & VTipo & "')) "
        End If
        ' Keeps only digits and commas, so "12, 34" becomes "12,34". The filter applies only when
        ' more than one character remains, so an empty list and a single-digit list both leave
        ' municipalities unfiltered.
        municipiosIn = Regex.Replace(municipiosIn, "[^0-9,]", "")
        If (municipiosIn.Length > 1) Then
            sSQL = sSQL & " AND (Ocorrencia.MunicipioID IN (" & municipiosIn & ")) "
        End If

        CnDados = Conexao.AbreConexao()
        cmdPesquisa = New SqlCommand(sSQL, CnDados)
        cmdPesquisa.CommandType = CommandType.Text
        cmdPesquisa.Parameters.Add("@DtInicial", SqlDbType.DateTime)
        cmdPesquisa.Parameters("@DtInicial").Value = DtInicio
        cmdPesquisa.Parameters.Add("@DtFinal", SqlDbType.DateTime)
        cmdPesquisa.Parameters("@DtFinal").Value = DtFinal
        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)
        aDados = New DataTable
        ' With these two columns added before Load, an empty result still exposes VeiculoID and
        ' VeiculoDS to callers.
        aDados.Columns.Add("VeiculoID")
        aDados.Columns.Add("VeiculoDS")

        If cDados.HasRows = True Then
            aDados.Load(cDados)

        End If
        cDados.Close()

        Return aDados
    End Function


    '''<summary> Busca todos os operadores atendidos em uso pelo sistema.
    ''' </summary>
    Friend Shared Function CarregaOperadores(ByVal perfilTP As Integer, ByVal municipiosIn As String, ByVal DtInicio As DateTime, ByVal DtFinal As DateTime) As DataTable

        Dim CnDados As SqlConnection
        Dim sSQLtemp As String = ""
        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As DataTable

        ' Maps perfilTP 1, 2 and 3 to a single profession code, and any other value, including 0,
        ' to all three. The result is a quoted list placed inside IN.
        Select Case perfilTP
            Case 1
                sSQLtemp = " 'TARM' "
            Case 2
                sSQLtemp = " 'MEDICO' "
            Case 3
                sSQLtemp = " 'RADOPE' "
            Case Else
                sSQLtemp = " 'TARM', 'MEDICO', 'RADOPE' "
        End Select

        ' COD_USUARIO is joined to OperadoresDados here and to Equipes in
        ' CarregaEquipesTempoResposta. The EQUIPE flag, 0 here and 1 there, keeps the two readings
        ' apart.
        sSQL = " SELECT  DISTINCT  OperadoresDados.OperadorID, OperadoresDados.OperadorApelido " & _
            " FROM         TEMPO_RESPOSTA INNER JOIN " & _
            "                         OperadoresDados ON TEMPO_RESPOSTA.COD_USUARIO = OperadoresDados.OperadorID INNER JOIN " & _
            "                         Ocorrencia ON TEMPO_RESPOSTA.OCORRENCIA_ID = Ocorrencia.OcorrenciaID INNER JOIN " & _
            "                         TBS_Municipios_IBGE ON Ocorrencia.MunicipioID = TBS_Municipios_IBGE.Cod_Municipio  " & _
            " WHERE     (OperadoresDados.ProfisionalTP IN (" & sSQLtemp & ")) AND (TEMPO_RESPOSTA.ATIVO = 1) "

        ' Uses the same digit-and-comma cleaning and more-than-one-character rule as
        ' CarregaVeiculos.
        municipiosIn = Regex.Replace(municipiosIn, "[^0-9,]", "")
        If (municipiosIn.Length > 1) Then
            sSQL = sSQL & "AND (TBS_Municipios_IBGE.Cod_Municipio IN (" & municipiosIn & ")) "
        End If
        ' The window is tested on DT_INICIO_EVENT, not on the occurrence end date used by the
        ' vehicle and municipality lists.
        sSQL = sSQL & " AND (TEMPO_RESPOSTA.ATIVO = 1) AND (TEMPO_RESPOSTA.EQUIPE = 0) AND (TEMPO_RESPOSTA.DT_INICIO_EVENT >= @DtInicial) " & _
            "AND (TEMPO_RESPOSTA.DT_INICIO_EVENT <= @DtFinal)  " & _
            " ORDER BY OperadoresDados.OperadorApelido "

        CnDados = Conexao.AbreConexao()
        cmdPesquisa = New SqlCommand(sSQL, CnDados)
        cmdPesquisa.CommandType = CommandType.Text
        cmdPesquisa.Parameters.Add("@DtInicial", SqlDbType.DateTime)
        cmdPesquisa.Parameters("@DtInicial").Value = DtInicio
        cmdPesquisa.Parameters.Add("@DtFinal", SqlDbType.DateTime)
        cmdPesquisa.Parameters("@DtFinal").Value = DtFinal
        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)
        ' No columns are pre-added here, so an empty result is a table with no columns.
        aDados = New DataTable
        If cDados.HasRows = True Then
            aDados.Load(cDados)

        End If
        cDados.Close()

        Return aDados
    End Function


    Friend Shared Function CarregaMunicipiosTempoResposta() As DataTable

        ' Recupera municipios
        Dim CnDados As SqlConnection
        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As New DataTable

        ' Active response-time records only, with no date filter and no ordering; the dated
        ' overload adds both.
        sSQL = " SELECT  DISTINCT   TBS_Municipios_IBGE.Cod_Municipio, TBS_Municipios_IBGE.Municipio " & _
            "    FROM         TEMPO_RESPOSTA INNER JOIN " & _
            "                            Ocorrencia ON TEMPO_RESPOSTA.OCORRENCIA_ID = Ocorrencia.OcorrenciaID INNER JOIN " & _
            "                            TBS_Municipios_IBGE ON Ocorrencia.MunicipioID = TBS_Municipios_IBGE.Cod_Municipio    " & _
            " WHERE     (TEMPO_RESPOSTA.ATIVO = 1) "

        CnDados = Conexao.AbreConexao()
        cmdPesquisa = New SqlCommand(sSQL, CnDados)
        cmdPesquisa.CommandType = CommandType.Text

        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)

        If cDados.HasRows = True Then
            aDados.Load(cDados)
        End If
        cDados.Close()
        Return aDados
    End Function

    Friend Shared Function CarregaEquipesTempoResposta() As DataTable

        ' Recupera equipes
        Dim CnDados As SqlConnection
        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As New DataTable

        ' EQUIPE = 1 marks the rows whose COD_USUARIO the join reads as a team ID.
        sSQL = " SELECT DISTINCT Equipes.EquipeID, Equipes.EquipeDS" &
            " FROM         TEMPO_RESPOSTA INNER JOIN" &
            "                         Equipes ON TEMPO_RESPOSTA.COD_USUARIO = Equipes.EquipeID " &
            " WHERE (TEMPO_RESPOSTA.ATIVO = 1) AND (TEMPO_RESPOSTA.EQUIPE = 1) "

        CnDados = Conexao.AbreConexao()
        cmdPesquisa = New SqlCommand(sSQL, CnDados)
        cmdPesquisa.CommandType = CommandType.Text

        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)

        If cDados.HasRows = True Then
            aDados.Load(cDados)
        End If
        cDados.Close()
        Return aDados
    End Function

    ''' <summary>
    ''' Reasons of occurrences finished in the inclusive window, ordered by description. A tipoID of
    ''' 0 means any type.
    ''' </summary>
    Friend Shared Function CarregaMotivos(ByVal tipoID As Integer, ByVal dtInicial As DateTime, ByVal dtFinal As DateTime) As DataTable
        Dim sqlCon As SqlConnection
        Dim sqlComando As StringBuilder = New StringBuilder
        sqlComando.AppendLine("SELECT  DISTINCT   Motivo.MotivoID, Motivo.MotivoDS")
        sqlComando.AppendLine("FROM Ocorrencia")
        sqlComando.AppendLine("INNER JOIN Motivo")
        sqlComando.AppendLine("    ON Ocorrencia.MotivoID = motivo.MotivoID")
        sqlComando.AppendLine("WHERE (Ocorrencia.OcorrenciaFinalDT IS NOT NULL)")
        If tipoID <> 0 Then sqlComando.AppendLine("AND Ocorrencia.TipoID = @tipoID")
        sqlComando.AppendLine("AND (Ocorrencia.OcorrenciaFinalDT >= @dataInicial)")
        sqlComando.AppendLine("AND (Ocorrencia.OcorrenciaFinalDT <= @dataFinal)")
        sqlComando.AppendLine("ORDER BY Motivo.MotivoDS")

        sqlCon = Conexao.AbreConexao()
        Dim cmd As SqlCommand = New SqlCommand(sqlComando.ToString, sqlCon)
        ' The parameter is always supplied, but when tipoID is 0 the text has no @tipoID and the
        ' value goes unused.
        cmd.Parameters.Add("@tipoID", SqlDbType.Int).Value = tipoID
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@dataInicial", SqlDbType.DateTime).Value = dtInicial
        cmd.Parameters.Add("@dataFinal", SqlDbType.DateTime).Value = dtFinal

        Dim reader As SqlDataReader
        Dim dt = New DataTable

        Try
            reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            If reader.HasRows = True Then
                dt.Load(reader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Closing and disposing here runs whether the query succeeded or the Catch rethrew.
            sqlCon.Close()
            sqlCon.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Occurrence types found among occurrences finished in the inclusive window, ordered by
    ''' description, with the same connection handling as CarregaMotivos.
    ''' </summary>
    Friend Shared Function CarregaTipos(ByVal dtInicial As DateTime, ByVal dtFinal As DateTime) As DataTable
        Dim sqlCon As SqlConnection
        Dim sqlComando As StringBuilder = New StringBuilder
        sqlComando.AppendLine("SELECT DISTINCT Tipo.TipoID, Tipo.TipoDS")
        sqlComando.AppendLine("FROM Ocorrencia")
        sqlComando.AppendLine("INNER JOIN Tipo")
        sqlComando.AppendLine("    ON Ocorrencia.TipoID = Tipo.TipoID")
        sqlComando.AppendLine("WHERE")
        sqlComando.AppendLine("(Ocorrencia.OcorrenciaFinalDT IS NOT NULL)")
        sqlComando.AppendLine("AND (Ocorrencia.OcorrenciaFinalDT >= @dataInicial)")
        sqlComando.AppendLine("AND (Ocorrencia.OcorrenciaFinalDT <= @dataFinal)")
        sqlComando.AppendLine("ORDER BY Tipo.TipoDS")

        sqlCon = Conexao.AbreConexao()
        Dim cmd As SqlCommand = New SqlCommand(sqlComando.ToString, sqlCon)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@dataInicial", SqlDbType.DateTime).Value = dtInicial
        cmd.Parameters.Add("@dataFinal", SqlDbType.DateTime).Value = dtFinal

        Dim reader As SqlDataReader
        Dim dt = New DataTable

        Try
            reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            If reader.HasRows = True Then
                dt.Load(reader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            sqlCon.Close()
            sqlCon.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Genders recorded for victims of occurrences finished in the inclusive window. Unlike the
    ''' neighbouring lists, it has no ORDER BY.
    ''' </summary>
    Friend Shared Function CarregaGeneros(ByVal dtInicial As DateTime, ByVal dtFinal As DateTime) As DataTable
        Dim sqlCon As SqlConnection
        Dim sqlComando As StringBuilder = New StringBuilder
        sqlComando.AppendLine("SELECT  DISTINCT")
        sqlComando.AppendLine("    TBS_Sexo.SexoCOD, TBS_Sexo.SexoDS")
        sqlComando.AppendLine("FROM Ocorrencia")
        sqlComando.AppendLine("    INNER JOIN Vitimas")
        sqlComando.AppendLine("        ON Ocorrencia.OcorrenciaID = Vitimas.OcorrenciaID")
        sqlComando.AppendLine("    INNER JOIN TBS_Sexo")
        sqlComando.AppendLine("        ON Vitimas.Sexo = TBS_Sexo.SexoCOD")
        sqlComando.AppendLine("WHERE")
        sqlComando.AppendLine("(Ocorrencia.OcorrenciaFinalDT IS NOT NULL)")
        sqlComando.AppendLine("AND (Ocorrencia.OcorrenciaFinalDT >= @dataInicial)")
        sqlComando.AppendLine("AND (Ocorrencia.OcorrenciaFinalDT <= @dataFinal)")

        sqlCon = Conexao.AbreConexao()
        Dim cmd As SqlCommand = New SqlCommand(sqlComando.ToString, sqlCon)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@dataInicial", SqlDbType.DateTime).Value = dtInicial
        cmd.Parameters.Add("@dataFinal", SqlDbType.DateTime).Value = dtFinal

        Dim reader As SqlDataReader
        Dim dt = New DataTable

        Try
            reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            If reader.HasRows = True Then
                dt.Load(reader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            sqlCon.Close()
            sqlCon.Dispose()
        End Try

        Return dt
    End Function
    Friend Shared Function CarregaMunicipiosTempoResposta(ByVal dtInicio As DateTime, ByVal dtFinal As DateTime) As DataTable

        ' Recupera municipios
        Dim CnDados As SqlConnection
        Dim sSQL As String
        Dim cmdPesquisa As SqlCommand
        Dim cDados As SqlDataReader
        Dim aDados As New DataTable

        ' A record counts only if DT_INICIO is on or after dtInicio and DT_FIM is on or before
        ' dtFinal, so a record spanning either bound is left out.
        sSQL = " SELECT DISTINCT TBS_Municipios_IBGE.Cod_Municipio, TBS_Municipios_IBGE.Municipio" &
            " FROM TEMPO_RESPOSTA INNER JOIN" &
            " Ocorrencia ON TEMPO_RESPOSTA.OCORRENCIA_ID = Ocorrencia.OcorrenciaID INNER JOIN" &
            " TBS_Municipios_IBGE ON Ocorrencia.MunicipioID = TBS_Municipios_IBGE.Cod_Municipio" &
            " WHERE (TEMPO_RESPOSTA.ATIVO = 1)" &
            " AND (TEMPO_RESPOSTA.DT_INICIO >= @DtInicial)" &
            " AND (TEMPO_RESPOSTA.DT_FIM <= @DtFinal) "

        sSQL = sSQL & " ORDER BY TBS_Municipios_IBGE.Municipio "

        CnDados = Conexao.AbreConexao()
        cmdPesquisa = New SqlCommand(sSQL, CnDados)
        cmdPesquisa.CommandType = CommandType.Text

        cmdPesquisa.Parameters.Add("@DtInicial", SqlDbType.DateTime)
        cmdPesquisa.Parameters("@DtInicial").Value = dtInicio
        cmdPesquisa.Parameters.Add("@DtFinal", SqlDbType.DateTime)
        cmdPesquisa.Parameters("@DtFinal").Value = dtFinal


        cDados = cmdPesquisa.ExecuteReader(CommandBehavior.CloseConnection)

        If cDados.HasRows = True Then
            aDados.Load(cDados)
        End If
        cDados.Close()

        Return aDados
    End Function
End Class
End Namespace
