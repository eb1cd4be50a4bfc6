' Builds and runs SQL Server report queries over occurrences, vehicle dispatches, response-time
' events, operator logs and victims, and hands the results back as DataTables. The occurrence
' count reports share one shape. Label columns come from the caller's options, then the per-day,
' per-month or per-year SUM columns and TOTAL from DiasMesInSelect, then ROLLUP or GROUPING SETS
' whose total rows read 'zTOTAL'. Caller code lists enter IN clauses as text after ListaNumerica
' filters them, while dates and other scalars go in as parameters. The response-time tables call
' celReader once per period and stage, and copy each one-row result into pivoted rows.
Imports System.Web.Configuration
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports System.Math
Imports System.Web

Namespace Classes
''' <summary>
''' Holds only Shared functions and no fields, so each report builds its own SQL text, command and
''' connection on every call.
''' </summary>
Public Class Relatorio

#Region "Metodos Publicos"

#Region "ENVIO"

    ''' <summary>
    ''' Counts dispatched vehicle movements of finished occurrences by vehicle type group, and
    ''' optionally by unit or municipality, over the period columns of DiasMesInSelect. tipoRel
    ''' chooses the call types, qtMunicipio chooses the label columns and grouping, and the two IN
    ''' lists narrow the rows.
    ''' </summary>
    Public Shared Function EnvioVeiculos(ByVal qtMunicipio As Integer, ByVal veiculoTp As String, ByVal tipoRel As String, ByVal DtInicial As Date, ByVal DtFinal As Date,
                                         ByVal municipiosIN As String, ByVal veiculosIN As String) As DataTable

        ' R3 takes call types 11, 14, 15 and 20, R4 takes only 11 and 20, and R5 takes only 14 and
        ' 15. The chosen list is spliced into the WHERE clause below as fixed text.
        Dim stringTR As String = ""
        If tipoRel = "R3" Then
            stringTR = "11, 14, 15, 20"
        ElseIf tipoRel = "R4" Then
            stringTR = "11,  20"
        ElseIf tipoRel = "R5" Then
            stringTR = "15 , 14"
        End If

        Dim cn As SqlConnection
        Dim sqlQuery As String = " SELECT "
        ' qtMunicipio 1 labels by type group and unit, more than 1 by municipality, type group and
        ' unit, and 0 or less by type group alone. The GROUP BY chosen further down must use these
        ' same expressions, or SQL Server rejects the select list.
        If qtMunicipio = 1 Then
            ' The CASE ends in ELSE 'OUTRO', so it never yields NULL on a detail row. NULL appears
            ' only on the empty grouping set, where COALESCE writes 'zTOTAL', and a NULL unit, the
            ' total row included, shows 'zSUBTOTAL'.
            sqlQuery += " COALESCE(  CASE  WHEN Veiculos.VeiculoTP IN ('VTI', 'VIT', 'USB') THEN 'USB' " +
                        " WHEN Veiculos.VeiculoTP IN ('AVI', 'VIR', 'USA') THEN 'USA' " +
                        " WHEN Veiculos.VeiculoTP IN ('HEL') THEN 'HEL'" +
                        " WHEN Veiculos.VeiculoTP IN ('MOT') THEN 'MOTO' " +
                        " ELSE 'OUTRO' END, 'zTOTAL') AS 'TIPO VEICULO', " +
                        " COALESCE( Veiculos.VeiculoDS , 'zSUBTOTAL') AS 'UNIDADE',"

        ElseIf qtMunicipio > 1 Then
            ' VeiculoDS is not wrapped in COALESCE here, so the grand total row carries NULL in
            ' that column while municipality and type group show 'zTOTAL'.
            sqlQuery += " COALESCE( TBS_Municipios_IBGE.Municipio , 'zTOTAL') AS 'MUNICÍPIO', " +
                        " COALESCE(  CASE  WHEN Veiculos.VeiculoTP IN ('VTI', 'VIT', 'USB') THEN 'USB' " +
                        " WHEN Veiculos.VeiculoTP IN ('AVI', 'VIR', 'USA') THEN 'USA' " +
                        " WHEN Veiculos.VeiculoTP IN ('HEL') THEN 'HEL'" +
                        " WHEN Veiculos.VeiculoTP IN ('MOT') THEN 'MOTO' " +
                        " ELSE 'OUTRO' END, 'zTOTAL') AS 'TIPO VEICULO', " +
                        " VeiculoDS,"
        Else
            ' With ROLLUP over the type group alone, the result has one row per group plus a final
            ' row labelled 'zTOTAL'.
            sqlQuery += " COALESCE(  CASE  WHEN Veiculos.VeiculoTP IN ('VTI', 'VIT', 'USB') THEN 'USB' " +
                        " WHEN Veiculos.VeiculoTP IN ('AVI', 'VIR', 'USA') THEN 'USA' " +
                        " WHEN Veiculos.VeiculoTP IN ('HEL') THEN 'HEL'" +
                        " WHEN Veiculos.VeiculoTP IN ('MOT') THEN 'MOTO' " +
                        " ELSE 'OUTRO' END, 'zTOTAL') AS 'TIPO VEICULO', "

        End If
        ' The period fragment ends with AS TOTAL and no comma, which is why every label branch
        ' above ends with a comma and FROM can follow directly. It is built from the dates as
        ' passed, before DtFinal is moved to the end of its day.
        sqlQuery = sqlQuery & Relatorio.DiasMesInSelect(DtInicial, DtFinal)

        ' Each OcorrenciaMovimentacao row with a dispatch time is one counted unit, so an
        ' occurrence with three dispatched vehicles adds 3. The inner joins drop occurrences whose
        ' municipality or vehicle has no matching row.
        sqlQuery += " FROM         OcorrenciaMovimentacao INNER JOIN " &
                    " Ocorrencia ON Ocorrencia.OcorrenciaID = OcorrenciaMovimentacao.OcorrenciaID INNER JOIN " &
                    " TBS_Municipios_IBGE ON Ocorrencia.MunicipioID = TBS_Municipios_IBGE.Cod_Municipio INNER JOIN " &
                    " Veiculos ON OcorrenciaMovimentacao.VeiculoID = Veiculos.VeiculoID " &
                    " WHERE     (Ocorrencia.LigacaoTPID IN (" & stringTR & "))  AND (Ocorrencia.OcorrenciaFinalDT IS NOT NULL) " &
                    " AND (Ocorrencia.OcorrenciaFinalDT >= @DtInicial) " &
                    " AND (Ocorrencia.OcorrenciaFinalDT <= @DtFinal) " &
                    " AND (Ocorrencia.MunicipioID IS NOT NULL) " &
                    " AND (OcorrenciaMovimentacao.EnvioEquipeDT IS NOT NULL) "

        ' The filter is added only when the text is longer than one character, so a single
        ' one-digit code adds no filter. municipiosIN must not be Nothing, since Length is read
        ' directly.
        If municipiosIN.Length > 1 Then
            sqlQuery += " AND (Ocorrencia.MunicipioID IN (" & ListaNumerica(municipiosIN) & ")) "
        End If


        ' Vehicles follow the same length rule, and ListaNumerica keeps only digits, commas and
        ' spaces before the list enters the SQL text.
        If veiculosIN.Length > 1 Then
            sqlQuery += " AND (veiculos.VeiculoID in (" & ListaNumerica(veiculosIN) & ")) "
        End If


        ' GROUPING SETS gives each (type group, unit) pair plus one grand total row, with no
        ' per-group subtotals. Example: two USB units and one HEL unit give three detail rows and
        ' one total row.
        If qtMunicipio = 1 Then
            sqlQuery += " GROUP BY GROUPING SETS((  CASE " +
                        " WHEN Veiculos.VeiculoTP IN ('VTI', 'VIT', 'USB') THEN 'USB' " +
                        " WHEN Veiculos.VeiculoTP IN ('AVI', 'VIR', 'USA') THEN 'USA' " +
                        " WHEN Veiculos.VeiculoTP IN ('HEL') THEN 'HEL' " +
                        " WHEN Veiculos.VeiculoTP IN ('MOT') THEN 'MOTO'" +
                        " ELSE 'OUTRO'" +
                        " END , Veiculos.VeiculoDS), ()) "
        ElseIf qtMunicipio > 1 Then
            ' The shape is the same with municipality leading, and the only extra row is again the
            ' single grand total, not one per municipality.
            sqlQuery += " GROUP BY GROUPING SETS((TBS_Municipios_IBGE.Municipio ,  CASE " +
                        " WHEN Veiculos.VeiculoTP IN ('VTI', 'VIT', 'USB') THEN 'USB' " +
                        " WHEN Veiculos.VeiculoTP IN ('AVI', 'VIR', 'USA') THEN 'USA' " +
                        " WHEN Veiculos.VeiculoTP IN ('HEL') THEN 'HEL'  " +
                        " WHEN Veiculos.VeiculoTP IN ('MOT') THEN 'MOTO'" +
                        " ELSE 'OUTRO'" +
                        " END  , Veiculos.VeiculoDS), ())"
        Else
            ' WITH ROLLUP over a single grouping expression adds just the grand total row.
            sqlQuery += " GROUP BY  CASE " +
                        " WHEN Veiculos.VeiculoTP IN ('VTI', 'VIT', 'USB') THEN 'USB' " +
                        " WHEN Veiculos.VeiculoTP IN ('AVI', 'VIR', 'USA') THEN 'USA' " +
                        " WHEN Veiculos.VeiculoTP IN ('HEL') THEN 'HEL'  " +
                        " WHEN Veiculos.VeiculoTP IN ('MOT') THEN 'MOTO'" +
                        " ELSE 'OUTRO'" +
                        " END  WITH ROLLUP "
        End If

        cn = Conexao.AbreConexao
        Dim cmd As New SqlCommand(sqlQuery, cn)
        cmd.CommandType = CommandType.Text

        ' Rebuilds DtFinal as day/month/year plus 23:59:59, so occurrences finished on the last
        ' day still pass the <= @DtFinal test. DateTime.Parse reads this text with the current
        ' culture, so day-first order is assumed. Example: a final date on day 15 at midnight
        ' becomes day 15 at 23:59:59.
        DtFinal = DateTime.Parse(DtFinal.Day.ToString() & "/" & DtFinal.Month.ToString() & "/" & DtFinal.Year.ToString() + " " + "23:59:59")

        cmd.Parameters.Add("@DtInicial", SqlDbType.DateTime)
        cmd.Parameters.Item("@DtInicial").Value = DtInicial

        cmd.Parameters.Add("@DtFinal", SqlDbType.DateTime)
        cmd.Parameters.Item("@DtFinal").Value = DtFinal

        ' CommandBehavior.CloseConnection ties the connection to the reader, so closing the reader
        ' also closes the connection.
        Dim rd As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim dt As New DataTable

        ' When there are no rows, Load is skipped and the returned table has no columns at all.
        If rd.HasRows Then
            dt.Load(rd)
        End If
        ' The reader is closed on both paths, so the connection is released whether or not Load
        ' ran.
        rd.Close()
        Return dt
    End Function

#End Region

    ''' <summary>
    ''' Metodo que recupera total, por mes, dia e total dos chamados recebidos, filtrado por muncipio(s)
    ''' </summary>
    ''' <param name="dataInicial"></param>
    ''' <param name="dataFinal"></param>
    ''' <param name="municipiosIN"></param>
    ''' <returns></returns>
    Friend Shared Function ChamadosRecebidos(ByVal dataInicial As Date, ByVal dataFinal As Date, ByVal municipiosIN As String) As DataTable

        ' Counts finished occurrences per municipality across the period columns. The ROLLUP row
        ' with a NULL municipality becomes 'zTOTAL' and holds the sums over all selected
        ' municipalities.
        Dim sqlQuery As String = " SELECT  COALESCE (MUNICIPIO, 'zTOTAL') AS MUNICÍPIO,  "
        sqlQuery += Relatorio.DiasMesInSelect(dataInicial, dataFinal)

        ' dataFinal is bound as passed, without the end-of-day step of EnvioVeiculos, so a value
        ' at midnight leaves out occurrences finished later that day. Occurrences whose
        ' municipality has no TBS_MUNICIPIOS_IBGE row are dropped by the inner join.
        sqlQuery += " FROM OCORRENCIA INNER JOIN TBS_MUNICIPIOS_IBGE ON OCORRENCIA.MUNICIPIOID = TBS_MUNICIPIOS_IBGE.COD_MUNICIPIO   " +
                    " WHERE      (Ocorrencia.OcorrenciaFinalDT IS NOT NULL)  " +
                    " AND (Ocorrencia.OcorrenciaFinalDT >= @dataInicial)  " +
                    " AND (Ocorrencia.OcorrenciaFinalDT <= @dataFinal )  " +
                    " AND (Ocorrencia.MunicipioID IS NOT NULL) "

        If municipiosIN.Length > 1 Then
            sqlQuery += " AND (Ocorrencia.MunicipioID IN (" & ListaNumerica(municipiosIN) & ")) "
        End If

        sqlQuery += " GROUP BY MUNICIPIO  " +
                    " WITH ROLLUP "

        ' Unlike the reader-based methods, the adapter's Fill gives the table its columns even
        ' when no rows match.
        Dim cn As SqlConnection = Conexao.AbreConexao()
        Dim cmd As New SqlCommand(sqlQuery, cn)
        Dim sqlAd As New SqlDataAdapter
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@dataInicial", SqlDbType.DateTime)
        cmd.Parameters.Item("@dataInicial").Value = dataInicial

        cmd.Parameters.Add("@dataFinal", SqlDbType.DateTime)
        cmd.Parameters.Item("@dataFinal").Value = dataFinal


        Dim dt As New DataTable
        Try

            sqlAd.SelectCommand = cmd
            ' Fill leaves an already open connection open, which is why the Finally block closes
            ' and disposes it after every outcome.
            sqlAd.Fill(dt)
            Return dt
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            sqlAd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    '''  Metodo que recupera total, por mes, e dia total dos chamados recebidos, filtrado por muncipio(s)
    ''' </summary>
    ''' <param name="dataInicial"></param>
    ''' <param name="dataFinal"></param>
    ''' <param name="qntMunicipio"></param>
    ''' <param name="municipiosIN"></param>
    ''' <returns></returns>
    Friend Shared Function ChamadosRecebidosPorTipo(ByVal qntMunicipio As Integer, ByVal tipoRel As Integer, ByVal dataInicial As Date, ByVal dataFinal As Date,
                                                    ByVal municipiosIN As String) As DataTable
        ' tipoRel picks the call-type group; LOG and GARVEZO build the same query.
        Const MASTER_LOG As Integer = 0
        Const MASTER_GARVEZO As Integer = 1
        Const MASTER_MORTE_EVIT As Integer = 2
        Const MASTER_SAUDE As Integer = 3
        Const MASTER_TROTE As Integer = 4
        Const MASTER_OUTROS As Integer = 5
        Dim sqlQuery As String

        sqlQuery = " SELECT DISTINCT  "
        ' For LOG and GARVEZO the CASE sorts call types into four labels. The WHERE list added
        ' below holds exactly the same seventeen IDs, so every detail row lands in one label and
        ' only rollup rows show 'zTOTAL'.
        If tipoRel = MASTER_GARVEZO Or tipoRel = MASTER_LOG Then

            If qntMunicipio > 1 Then
                sqlQuery += " COALESCE(MUNICIPIO, 'zTOTAL') AS MUNICIPIO, " +
                            " COALESCE(  CASE  " +
                            " WHEN Ocorrencia.LigacaoTPID IN ('11', '14', '15', '20') THEN 'Solicitação de Envio de Unidade Móvel'  " +
                            " WHEN Ocorrencia.LigacaoTPID IN ('9', '5')THEN 'Atendimento com orientação'  " +
                            " WHEN Ocorrencia.LigacaoTPID IN ('2')THEN 'Atendimento - TROTE'  " +
                            " WHEN Ocorrencia.LigacaoTPID IN ('3', '6','7', '8','10', '16', '18', '19', '17', '4') THEN 'Outros' " +
                            " END, 'zTOTAL' ) AS 'TIPO DE CHAMADA', "
            Else
                sqlQuery += " COALESCE( CASE " +
                            "   WHEN Ocorrencia.LigacaoTPID IN ('11', '14', '15', '20') THEN 'Solicitação de Envio de Unidade Móvel' " +
                            "   WHEN Ocorrencia.LigacaoTPID IN ('9', '5')THEN 'Atendimento com orientação' " +
                            "   WHEN Ocorrencia.LigacaoTPID IN ('2')THEN 'Atendimento - TROTE' " +
                            "   WHEN  Ocorrencia.LigacaoTPID IN ('3', '6','7', '8','10', '16', '18', '19', '17', '4') THEN 'Outros' " +
                            "  END, 'zTOTAL' ) AS 'TIPO DE CHAMADA', "
            End If

        End If
        ' MORTE_EVIT labels by the LigacaoTP description. With more than one municipality that
        ' description is not coalesced, so the grand total row shows NULL beside 'zTOTAL'.
        If tipoRel = MASTER_MORTE_EVIT Then
            If qntMunicipio > 1 Then
                sqlQuery += " COALESCE(MUNICIPIO, 'zTOTAL')AS MUNICIPIO, LigacaoTP.LigacaoTPDS AS 'TIPO DE CHAMADA', " +
                            " "
            Else
                sqlQuery += " COALESCE( LigacaoTP.LigacaoTPDS, 'zTOTAL') AS 'TIPO DE CHAMADA', " +
                            " "
            End If
        End If

        ' SAUDE with one municipality selects only the municipality label and is grouped by
        ' municipality, not by call type.
        If tipoRel = MASTER_SAUDE Then
            If qntMunicipio > 1 Then
                sqlQuery += " COALESCE(MUNICIPIO, 'zTOTAL') AS MUNICIPIO, " +
                            " LigacaoTP.LigacaoTPDS  AS 'TIPO DE CHAMADA'," +
                            " "
            Else
                sqlQuery += " COALESCE(MUNICIPIO, 'zTOTAL')AS MUNICIPIO , " +
                            " "
            End If
        End If

        ' TROTE has a single call type, so it is labelled and grouped by municipality whatever
        ' qntMunicipio is.
        If tipoRel = MASTER_TROTE Then
            sqlQuery += " COALESCE(MUNICIPIO, 'zTOTAL')AS MUNICIPIO , " +
                        " "
        End If

        ' OUTROS uses the description alone for one municipality, and municipality plus
        ' description otherwise, like MORTE_EVIT.
        If tipoRel = MASTER_OUTROS Then
            If qntMunicipio > 1 Then
                sqlQuery += " COALESCE(MUNICIPIO, 'zTOTAL') AS MUNICIPIO, " +
                            " LigacaoTP.LigacaoTPDS  AS 'TIPO DE CHAMADA'," +
                            " "
            Else
                sqlQuery += " COALESCE(LigacaoTP.LigacaoTPDS, 'zTOTAL')  AS 'TIPO DE CHAMADA', " +
                            " "
            End If
        End If


        ' Each branch above ends its label list with a comma, which the period fragment needs
        ' because it starts with SUM. A tipoRel outside 0 to 5 matches no branch, so only the
        ' period columns are selected.
        sqlQuery = sqlQuery & Relatorio.DiasMesInSelect(dataInicial, dataFinal)

        sqlQuery += " FROM  OCORRENCIA INNER JOIN" +
                    " TBS_MUNICIPIOS_IBGE ON OCORRENCIA.MUNICIPIOID = TBS_MUNICIPIOS_IBGE.COD_MUNICIPIO   " +
                    "INNER JOIN LigacaoTP ON Ocorrencia.LigacaoTPID = LigacaoTP.LigacaoTPID  "

        ' Only MORTE_EVIT adds this join, so each of its occurrences counts once per
        ' OcorrenciaMovimentacao row.
        If tipoRel = MASTER_MORTE_EVIT Then

            sqlQuery += " INNER JOIN  OcorrenciaMovimentacao ON Ocorrencia.OcorrenciaID = OcorrenciaMovimentacao.OcorrenciaID "


        End If

        sqlQuery += " WHERE      (Ocorrencia.OcorrenciaFinalDT IS NOT NULL)  " +
                    " AND (Ocorrencia.OcorrenciaFinalDT >= @dataInicial)  " +
                    " AND (Ocorrencia.OcorrenciaFinalDT <= @dataFinal )  " +
                    " AND (Ocorrencia.MunicipioID IS NOT NULL) "


        If tipoRel = MASTER_LOG Or tipoRel = MASTER_GARVEZO Then
            sqlQuery += " AND Ocorrencia.LigacaoTPID IN ('11', '14', '15', '20','9', '5','2','3', '6','7', '8','10', '16', '18', '19', '17', '4') "
        End If

        If tipoRel = MASTER_MORTE_EVIT Then
            ' MORTE_EVIT keeps types 11, 14, 15 and 20, and SAUDE keeps 9 and 5, matching the
            ' single label that each one's CASE gives in its GROUPING SETS.
            sqlQuery += " AND Ocorrencia.LigacaoTPID IN ('11', '14', '15', '20') "
        End If

        If tipoRel = MASTER_SAUDE Then
            sqlQuery += "  AND Ocorrencia.LigacaoTPID IN ('9', '5') "
        End If

        If tipoRel = MASTER_TROTE Then
            sqlQuery += "  AND Ocorrencia.LigacaoTPID IN ('2') "
        End If
        If tipoRel = MASTER_OUTROS Then
            sqlQuery += "  AND Ocorrencia.LigacaoTPID IN ('3', '6','7', '8','10', '16', '18', '19', '17','4')  "
        End If

        If municipiosIN.Length > 1 Then
            sqlQuery += " AND (Ocorrencia.MunicipioID IN (" & ListaNumerica(municipiosIN) & ")) "
        End If

        ' Example with two municipalities: ROLLUP over (MUNICIPIO, label) yields each
        ' municipality-label row, one subtotal per municipality whose label is 'zTOTAL', and a
        ' grand total with 'zTOTAL' in both columns.
        If tipoRel = MASTER_LOG Or tipoRel = MASTER_GARVEZO Then
            If qntMunicipio > 1 Then
                sqlQuery += " GROUP BY " +
                            " MUNICIPIO, " +
                            " CASE  " +
                            "  WHEN Ocorrencia.LigacaoTPID IN ('11', '14', '15', '20') THEN 'Solicitação de Envio de Unidade Móvel'  " +
                            "  WHEN Ocorrencia.LigacaoTPID IN ('9', '5')THEN 'Atendimento com orientação'  " +
                            "  WHEN Ocorrencia.LigacaoTPID IN ('2')THEN 'Atendimento - TROTE'  " +
                            "  WHEN Ocorrencia.LigacaoTPID IN ('3', '6','7', '8','10', '16', '18', '19', '17','4') THEN 'Outros'  " +
                            " END " +
                            " WITH ROLLUP "
            Else
                sqlQuery += " GROUP BY " +
                            "   CASE  " +
                            "  WHEN Ocorrencia.LigacaoTPID IN ('11', '14', '15', '20') THEN 'Solicitação de Envio de Unidade Móvel'  " +
                            "  WHEN Ocorrencia.LigacaoTPID IN ('9', '5')THEN 'Atendimento com orientação'  " +
                            "  WHEN Ocorrencia.LigacaoTPID IN ('2')THEN 'Atendimento - TROTE'  " +
                            "  WHEN Ocorrencia.LigacaoTPID IN ('3', '6','7', '8','10', '16', '18', '19', '17','4') THEN 'Outros'  " +
                            " END " +
                            " WITH ROLLUP "
            End If

        End If

        ' GROUPING SETS with the full tuple and () gives detail rows and one grand total only,
        ' with no per-municipality subtotals. The CASE causes no extra split because every row
        ' already passed the 11, 14, 15, 20 filter. The text ends in a semicolon, so nothing may
        ' be appended after it.
        If tipoRel = MASTER_MORTE_EVIT Then
            If qntMunicipio > 1 Then
                sqlQuery += " " +
                            " GROUP BY GROUPING SETS((TBS_Municipios_IBGE.Municipio , " +
                            "      CASE " +
                            "        WHEN Ocorrencia.LigacaoTPID IN ('11', '14', '15', '20') THEN 'Solicitação de Envio de Unidade Móvel' " +
                            "      END   " +
                            "   , LigacaoTPDS), ()); " +
                            " "

            Else

                sqlQuery += " GROUP BY  LigacaoTP.LigacaoTPDS " +
                            " WITH ROLLUP " +
                            " "

            End If

        End If

        ' SAUDE follows the same pattern as MORTE_EVIT, with the CASE fixed by the 9 and 5 filter
        ' and the same closing semicolon.
        If tipoRel = MASTER_SAUDE Then
            If qntMunicipio > 1 Then
                sqlQuery += " " +
                            " GROUP BY GROUPING SETS((TBS_Municipios_IBGE.Municipio , " +
                            "      CASE " +
                            "        WHEN Ocorrencia.LigacaoTPID IN ('9', '5') THEN 'Atendimento com orientação' " +
                            "      END   " +
                            "   , LigacaoTPDS), ()); " +
                            " "

            Else

                sqlQuery += "  GROUP BY  MUNICIPIO WITH ROLLUP " +
                            " "
            End If

        End If
        If tipoRel = MASTER_TROTE Then
            sqlQuery += "  GROUP BY  MUNICIPIO  " +
                        " WITH ROLLUP " +
                        " "
        End If
        ' For more than one municipality this uses the same GROUPING SETS pattern over
        ' municipality and description, and otherwise a ROLLUP on description.
        If tipoRel = MASTER_OUTROS Then
            If qntMunicipio > 1 Then
                sqlQuery += " " +
                            " GROUP BY GROUPING SETS((TBS_Municipios_IBGE.Municipio , " +
                            "      CASE " +
                            "        WHEN Ocorrencia.LigacaoTPID IN ('3', '6','7', '8','10', '16', '18', '19', '17') THEN 'Outros' " +
                            "      END   " +
                            "   , LigacaoTPDS), ()); " +
                            " "

            Else

                sqlQuery += "  GROUP BY  LigacaoTPDS  " +
                            " WITH ROLLUP " +
                            " "

            End If

        End If

        ' Execution and cleanup match ChamadosRecebidos, and dataFinal is again bound without an
        ' end-of-day adjustment.
        Dim cn As SqlConnection = Conexao.AbreConexao()
        Dim cmd As New SqlCommand(sqlQuery, cn)
        Dim sqlAd As New SqlDataAdapter
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@dataInicial", SqlDbType.DateTime)
        cmd.Parameters.Item("@dataInicial").Value = dataInicial

        cmd.Parameters.Add("@dataFinal", SqlDbType.DateTime)
        cmd.Parameters.Item("@dataFinal").Value = dataFinal


        Dim dt As New DataTable
        Try

            sqlAd.SelectCommand = cmd
            sqlAd.Fill(dt)
            Return dt
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            sqlAd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cria string no formato DiaxDia ou MesxMes ou AnoxAno para usar como Colunnas na tabela
    ''' </summary>
    ''' <param name="DtInicial"></param>
    ''' <param name="DtFinal"></param>
    ''' <returns></returns>
    Friend Shared Function DiasMesInSelect(ByVal DtInicial As Date, ByVal DtFinal As Date) As String
        ' Returns a SELECT fragment with one labelled SUM column per day, month or year between
        ' the two dates, followed by a TOTAL column. The whole-day distance chooses the unit: up
        ' to 30 days gives days, up to 365 gives months, and anything longer gives years.
        Dim diaInicial As Integer = DtInicial.Day
        Dim diaFinal As Integer = DtFinal.Day
        Dim mesInicial As Integer = DtInicial.Month
        Dim mesFinal As Integer = DtFinal.Month
        Dim anoInicial As Integer = DtInicial.Year
        Dim anoFinal As Integer = DtFinal.Year
        ' This is read only when the range crosses into another month, as the upper bound of the
        ' first month's days.
        Dim UltimoDiadoMesInicial As Integer = Date.DaysInMonth(DtInicial.Year, DtInicial.Month)

        ' DiasEntreDatas returns absolute whole days, so swapping the dates still picks the same
        ' unit.
        Dim dias As Integer = DiasEntreDatas(DtInicial, DtFinal)
        Dim instring As String = String.Empty

        ' Columns test only the day, month or year part of OCORRENCIAFINALDT (a month of a period
        ' that crosses a year tests its year too); the caller's date range is what ties each
        ' number to one period.
        If dias <= 30 Then
            ' Example: day 28 of month 4 to day 2 of month 5 is 4 days, giving columns '28/4',
            ' '29/4', '30/4', '1/5' and '2/5'.
            If DtInicial.Month <> DtFinal.Month Then
                'Monta os nome das colunas diasa entre Dias ou Meses de Meses diferentes
                For I = diaInicial To UltimoDiadoMesInicial
                    instring = instring & " SUM(CASE WHEN DATEPART(DAY, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) '" & I & "/" &
                               DtInicial.Month & "', "
                Next
                For I = 1 To diaFinal
                    instring = instring & " SUM(CASE WHEN DATEPART(DAY, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) '" & I & "/" &
                               DtFinal.Month & "', "
                Next
                ' The TOTAL sums the same expressions. The first loop ends each term with '+' and
                ' the second starts each with '+', so where they meet the text reads 'SUM(...) + +
                ' SUM(...)', which SQL Server reads as adding a unary plus term.
                For I = diaInicial To UltimoDiadoMesInicial
                    instring = instring & " SUM(CASE WHEN DATEPART(DAY, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) + "
                Next
                For I = 1 To diaFinal
                    instring = instring & " + SUM(CASE WHEN DATEPART(DAY, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) "
                Next
                instring = instring & " AS TOTAL "
            Else
                'Monta os nome das colunas Diarias do mesmo Mês

                For I = diaInicial To diaFinal
                    ' Same-month labels are the bare day number. Example: days 3 to 5 give columns
                    ' '3', '4' and '5'.
                    instring = instring & " SUM(CASE WHEN DATEPART(DAY, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) '" & I & "', "
                Next
                ' Every term starts with '+', so the first one follows the last column's comma as
                ' a unary plus: ', + SUM(..3..) + SUM(..4..) + SUM(..5..) AS TOTAL'.
                For I = diaInicial To diaFinal
                    instring = instring & " + SUM(CASE WHEN DATEPART(DAY, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) "
                Next
                instring = instring & " AS TOTAL "
            End If

        ElseIf dias <= 365 Then
            'Monta os nome das colunas Sendo Meses diferentes
            If DtInicial.Year <> DtFinal.Year Then
                ' Months of the starting year run up to 12, and months of the final year start
                ' from 1. Example: month 11 of one year to month 2 of the next gives NOV, DEZ, JAN
                ' and FEV.
                For I = mesInicial To 12
                    instring = instring & " SUM(CASE WHEN DATEPART(MONTH, OCORRENCIAFINALDT) = " & I & " AND DATEPART(YEAR, OCORRENCIAFINALDT) = " & anoInicial & "  THEN 1 ELSE 0 END) '" & FormataMes(I) & "', "
                Next
                For I = 1 To mesFinal
                    instring = instring & " SUM(CASE WHEN DATEPART(MONTH, OCORRENCIAFINALDT) = " & I & " AND DATEPART(YEAR, OCORRENCIAFINALDT) = " & anoFinal & "  THEN 1 ELSE 0 END) '" & FormataMes(I) & "', "
                Next
                ' The TOTAL uses the same joined '+ +' layout as the day case that crosses months.
                For I = mesInicial To 12
                    instring = instring & " SUM(CASE WHEN DATEPART(MONTH, OCORRENCIAFINALDT) = " & I & " AND DATEPART(YEAR, OCORRENCIAFINALDT) = " & anoInicial & "  THEN 1 ELSE 0 END) + "
                Next
                For I = 1 To mesFinal
                    instring = instring & " + SUM(CASE WHEN DATEPART(MONTH, OCORRENCIAFINALDT) = " & I & " AND DATEPART(YEAR, OCORRENCIAFINALDT) = " & anoFinal & "  THEN 1 ELSE 0 END) "
                Next
                instring = instring & " AS TOTAL "
            Else
                'Monta os nome das colunas Sendo Meses do mesmo Ano

                For I = mesInicial To mesFinal
                    ' Example: months 3 to 5 of one year give columns MAR, ABR and MAI.
                    instring = instring & " SUM(CASE WHEN DATEPART(MONTH, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) '" & FormataMes(I) & "', "
                Next

                ' boolMes records that the first term is written, so only later terms get a
                ' leading '+', giving SUM(m3) + SUM(m4) + SUM(m5).
                Dim boolMes As Boolean = False
                For I = mesInicial To mesFinal
                    If Not boolMes Then
                        instring = instring & " SUM(CASE WHEN DATEPART(MONTH, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) "
                        boolMes = True
                    Else
                        instring = instring & " + SUM(CASE WHEN DATEPART(MONTH, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) "
                    End If

                Next
                instring = instring & " AS TOTAL "
            End If
        Else
            'Monta os nome das colunas, Meses diferentes de Anos diferentes

            For I = anoInicial To anoFinal
                ' Beyond 365 days there is one column per calendar year, labelled with the year
                ' number. boolMes plays the same first-term role in the TOTAL loop below.
                instring = instring & " SUM(CASE WHEN DATEPART(YEAR, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) '" & I & "', "
            Next

            Dim boolMes As Boolean = False
            For I = anoInicial To anoFinal
                If Not boolMes Then
                    instring = instring & " SUM(CASE WHEN DATEPART(YEAR, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) "
                    boolMes = True
                Else
                    instring = instring & " + SUM(CASE WHEN DATEPART(YEAR, OCORRENCIAFINALDT) = " & I & "  THEN 1 ELSE 0 END) "
                End If

            Next
            instring = instring & " AS TOTAL "
        End If
        Return instring
    End Function

    ''' <summary>
    ''' Recupera o  TMR dos Chamados do periodo
    ''' </summary>
    ''' <param name="qtMunicipio"></param>
    ''' <param name="DtInicial"></param>
    ''' <param name="DtFinal"></param>
    ''' <param name="municipiosIN"></param>
    ''' <param name="isMes"></param>
    ''' <returns></returns>
    Public Shared Function TempoResposta(ByVal qtMunicipio As Integer, ByVal DtInicial As Date, ByVal DtFinal As Date,
                                         ByVal municipiosIN As String, ByVal isMes As Boolean) As DataTable

        ' Produces a two-row table for the span between events 1 and 8. It has one _Qt/_T column
        ' pair per month or day, a first row of 'Qtd'/'Tempo' labels, and a second row of values
        ' read from celReader.
        Dim dtReturn As New DataTable
        Dim rd As SqlDataReader
        Dim dataini As Integer = DtInicial.Month
        Dim datafim As Integer = DtFinal.Month
        Dim diaini As Integer = DtInicial.Day
        Dim diafim As Integer = DtFinal.Day
        ' Both rows are created before any column exists. They are filled by position and added
        ' only at the end, labels first.
        Dim dr As DataRow = dtReturn.NewRow
        Dim drIT As DataRow = dtReturn.NewRow
        ' itemInicio and itemFim are the positions of the current _Qt and _T cells, and both move
        ' two places after each filled pair.
        Dim itemInicio As Integer = 0
        Dim itemFim As Integer = 1
        Dim c As Integer, cInicio As Integer, cFinal As Integer

        ' The month count wraps the year. Example: month 11 to month 2 gives cFinal = 12 - 11 + 2
        ' + 1 = 4, and c runs 11, 12, 1, 2.
        If isMes Then
            c = dataini
            If dataini <= datafim Then
                cInicio = dataini
                cFinal = datafim
            Else
                cFinal = 12 - dataini + datafim + 1
                cInicio = 1
            End If
            For I = cInicio To cFinal
                Dim nomeColuna As String = FormataMes(c)
                dtReturn.Columns.Add(New System.Data.DataColumn(nomeColuna & "_Qt"))
                dtReturn.Columns.Add(New System.Data.DataColumn(nomeColuna & "_T"))
                ' In month mode contador and mes both receive the month number c.
                rd = celReader(c, c, DtInicial, DtFinal, 1, 8, municipiosIN, isMes)
                ' celReader's outer SELECT aggregates with no GROUP BY, so it returns exactly one
                ' row even when nothing matches. The pair positions therefore advance for every
                ' period.
                If rd.HasRows Then
                    Dim Dt As New DataTable
                    Dt.Load(rd)
                    dr.Item(itemInicio) = Dt.Rows(0)("Qtd")
                    dr.Item(itemFim) = Dt.Rows(0)("Tempo")
                    itemInicio = itemFim + 1
                    itemFim = itemInicio + 1
                End If
                ' After 12, c is set to 0 so the increment below brings it back to 1.
                If c = 12 Then
                    c = 0
                End If
                c += 1
            Next
        Else
            c = diaini
            ' When the start day number is below the end day number, only that span of day numbers
            ' is walked. Otherwise the count is the inclusive day difference. Example: day 28 to
            ' day 2 in a 30-day month is 4 days apart, so five days 28, 29, 30, 1, 2.
            If diaini < diafim Then
                cInicio = diaini
                cFinal = diafim
            Else
                cFinal = (DtFinal.Date - DtInicial.Date).Days + 1
                cInicio = 1
            End If
            For I = cInicio To cFinal
                dtReturn.Columns.Add(New System.Data.DataColumn(c.ToString & "_Qt"))
                dtReturn.Columns.Add(New System.Data.DataColumn(c.ToString & "_T"))
                ' The reader is fetched for the current day and month before c and dataini
                ' advance.
                rd = celReader(c, dataini, DtInicial, DtFinal, 1, 8, municipiosIN, isMes)
                ' Month length comes from DtInicial's year. On the last day, c returns to 1 and
                ' dataini moves to the next month, with 12 followed by 1.
                If c = Date.DaysInMonth(DtInicial.Year, dataini) Then
                    c = 1
                    dataini = dataini Mod 12 + 1
                Else
                    c += 1
                End If
                If rd.HasRows Then
                    Dim Dt As New DataTable
                    Dt.Load(rd)
                    dr.Item(itemInicio) = Dt.Rows(0)("Qtd")
                    dr.Item(itemFim) = Dt.Rows(0)("Tempo")
                    itemInicio = itemFim + 1
                    itemFim = itemInicio + 1
                End If
            Next
        End If
        For I = 0 To itemFim - 2
            If I Mod 2 = 0 Then
                drIT(I) = "Qtd"
            Else
                drIT(I) = "Tempo"
            End If
        Next


        dtReturn.Rows.Add(drIT)
        dtReturn.Rows.Add(dr)

        Return dtReturn

    End Function

    ''' <summary>
    ''' Recupera o  TMR dos Chamados do periodo
    ''' </summary>
    ''' <param name="qtMunicipio"></param>
    ''' <param name="DtInicial"></param>
    ''' <param name="DtFinal"></param>
    ''' <param name="municipiosIN"></param>
    ''' <param name="isMes"></param>
    ''' <returns></returns>
    Public Shared Function TempoRespostaDetalhado(ByVal qtMunicipio As Integer, ByVal DtInicial As Date, ByVal DtFinal As Date,
                                         ByVal municipiosIN As String, ByVal isMes As Boolean) As DataTable

        ' Builds one row per response stage, eight in all, each labelled in INDICE with a _Qt/_T
        ' pair per month or day, and a row of 'Qtd'/'Tempo' headers above them. Each stage repeats
        ' the period walk of TempoResposta with its own event range passed to celReader.
        Dim dtReturn As New DataTable
        Dim rd As SqlDataReader
        Dim dataini As Integer = DtInicial.Month
        Dim datafim As Integer = DtFinal.Month
        Dim diaini As Integer = DtInicial.Day
        Dim diafim As Integer = DtFinal.Day
        Dim dr As DataRow = dtReturn.NewRow
        ' Positions start at 1 because column 0 is INDICE.
        Dim itemInicio As Integer = 1
        Dim itemFim As Integer = 2
        Dim c As Integer, cInicio As Integer, cFinal As Integer, colunaInicio As Integer
        Dim colunaFim As Integer
        Dim nomeIndice As String = ""
        dtReturn.Columns.Add(New System.Data.DataColumn("INDICE"))

        For J = 0 To 7
            Dim drIT As DataRow = dtReturn.NewRow
            ' Each stage sets the start and end event codes that celReader receives as t1 and t2,
            ' and these also decide which item ATIVO values count. The stage with end code 12
            ' switches celReader to call type 2 only.
            Select Case J
                Case 0
                    nomeIndice = "TR TARM"
                    colunaInicio = 1
                    colunaFim = 2
                Case 1
                    nomeIndice = "TR MR"
                    colunaInicio = 3
                    colunaFim = 4
                Case 2
                    nomeIndice = "TR RO"
                    colunaInicio = 5
                    colunaFim = 6
                Case 3
                    nomeIndice = "TR RECURSO"
                    colunaInicio = 1
                    colunaFim = 6
                Case 4
                    nomeIndice = "TR Chegada Local"
                    colunaInicio = 1
                    colunaFim = 8
                Case 5
                    nomeIndice = "TR Chegada Destino"
                    colunaInicio = 1
                    colunaFim = 10
                Case 6
                    nomeIndice = "TR Liberação Recurso"
                    colunaInicio = 10
                    colunaFim = 11
                Case 7
                    nomeIndice = "TR Trotes"
                    colunaInicio = 1
                    colunaFim = 12
            End Select
            drIT(0) = nomeIndice

            If isMes Then
                c = dataini
                If dataini <= datafim Then
                    cInicio = dataini
                    cFinal = datafim
                Else
                    cFinal = 12 - dataini + datafim + 1
                    cInicio = 1
                End If
                For I = cInicio To cFinal
                    Dim nomeColuna As String = FormataMes(c)
                    ' Columns are added only in stage 0, and later stages fill the same positions
                    ' because they walk the same periods.
                    If J = 0 Then
                        dtReturn.Columns.Add(New System.Data.DataColumn(nomeColuna & "_Qt"))
                        dtReturn.Columns.Add(New System.Data.DataColumn(nomeColuna & "_T"))
                    End If

                    rd = celReader(c, c, DtInicial, DtFinal, colunaInicio, colunaFim, municipiosIN, isMes)
                    If rd.HasRows Then
                        Dim Dt As New DataTable
                        Dt.Load(rd)
                        drIT.Item(itemInicio) = Dt.Rows(0)("Qtd")
                        drIT.Item(itemFim) = Dt.Rows(0)("Tempo")
                        itemInicio = itemFim + 1
                        itemFim = itemInicio + 1
                    End If
                    If c = 12 Then
                        c = 0
                    End If
                    c += 1
                Next
            Else
                c = diaini
                ' Each stage walks the days again from the first month.
                dataini = DtInicial.Month
                If diaini < diafim Then
                    cInicio = diaini
                    cFinal = diafim
                Else
                    cFinal = (DtFinal.Date - DtInicial.Date).Days + 1
                    cInicio = 1
                End If
                For I = cInicio To cFinal
                    If J = 0 Then
                        dtReturn.Columns.Add(New System.Data.DataColumn(c.ToString & "_Qt"))
                        dtReturn.Columns.Add(New System.Data.DataColumn(c.ToString & "_T"))
                    End If
                    rd = celReader(c, dataini, DtInicial, DtFinal, colunaInicio, colunaFim, municipiosIN, isMes)
                    If c = Date.DaysInMonth(DtInicial.Year, dataini) Then
                        c = 1
                        dataini = dataini Mod 12 + 1
                    Else
                        c += 1
                    End If
                    If rd.HasRows Then
                        Dim Dt As New DataTable
                        Dt.Load(rd)
                        drIT.Item(itemInicio) = Dt.Rows(0)("Qtd")
                        drIT.Item(itemFim) = Dt.Rows(0)("Tempo")
                        itemInicio = itemFim + 1
                        itemFim = itemInicio + 1
                    End If
                Next
            End If
            ' The header row is filled once, after stage 0 has left itemFim at 2n+2. Odd positions
            ' get 'Qtd', even ones get 'Tempo', and position 0 stays empty under INDICE. Example:
            ' two periods give Qtd, Tempo, Qtd, Tempo in positions 1 to 4.
            If J = 0 Then
                For I = 0 To itemFim - 2
                    If I Mod 2 <> 0 Then
                        dr(I) = "Qtd"
                    Else
                        If I <> 0 Then
                            dr(I) = "Tempo"
                        End If
                    End If
                Next
                ' The header is added before the stage 0 row, so it is the table's first row.
                dtReturn.Rows.Add(dr)
            End If
            dtReturn.Rows.Add(drIT)
            ' The positions are reset so the next stage writes from position 1 again.
            itemInicio = 1
            itemFim = 2
        Next
        Return dtReturn

    End Function

    ''' <summary>
    '''  Metodo que constroi a consulta para os data reeders
    ''' </summary>
    ''' <param name="contador"></param>
    ''' <param name="mes"></param>
    ''' <param name="dataInicial"></param>
    ''' <param name="dataFinal"></param>
    ''' <param name="t1"></param>
    ''' <param name="t2"></param>
    ''' <param name="municipioIn"></param>
    ''' <param name="isMes"></param>
    ''' <returns></returns>
    Public Shared Function celReader(ByVal contador As Integer, ByVal mes As Integer, ByVal dataInicial As Date, ByVal dataFinal As Date,
                                     ByVal t1 As Integer, ByVal t2 As Integer, ByVal municipioIn As String, isMes As Boolean) As SqlDataReader

        ' Returns a reader over one row, with Qtd as the count of occurrences whose earliest
        ' qualifying item starts on the given month or day, and Tempo as their average span. The
        ' caller owns the reader, and closing it releases the connection.
        Dim cn As SqlConnection

        ' itemAtivo picks which TEMPO_RESP_ITENS.ATIVO values count. Traced for the stage ranges:
        ' (1,2), (3,4), (5,6) and (10,11) keep '1, 2, 3'; (1,6) and (1,8) give '2, 3'; (1,10)
        ' gives '3'; and (1,12) is reset to '1, 2, 3' below.
        Dim itemAtivo As String = "1, 2, 3"
        Dim coluna1 As Integer = t1 + 1
        If coluna1 <> t2 Then
            If t2 = 6 Or t2 = 8 Then
                itemAtivo = "2, 3"
            Else
                itemAtivo = "3"
            End If
        End If
        If t2 = 12 Then
            itemAtivo = "1, 2, 3"
        End If

        Dim sqlQ As New StringBuilder
        sqlQ.AppendLine(" SELECT ")
        ' Qtd counts the rows of the inner result whose TMIN falls on contador as a month or day
        ' number.
        If isMes Then
            sqlQ.AppendLine(" SUM(CASE WHEN (DATEPART(MONTH, AVERAGE.TMIN) = " & contador & ")  THEN 1 ELSE 0 END) Qtd, ")
        Else
            sqlQ.AppendLine(" SUM(CASE WHEN (DATEPART(DAY, AVERAGE.TMIN) = " & contador & ")  THEN 1 ELSE 0 END) Qtd, ")
        End If
        ' The span in seconds is averaged once with integer AVG, then split into minutes and
        ' seconds and joined as text; RIGHT('00' + ..., 2) pads the seconds to two digits.
        ' Example: spans of 50 s and 70 s give 60 s, so '1m00s'. With no matching occurrence,
        ' both Qtd and Tempo come back NULL.
        sqlQ.AppendLine(" CONVERT (VARCHAR, AVG (DATEDIFF(SECOND, AVERAGE.TMIN, AVERAGE.TMAX)) / 60) + 'm' ")
        sqlQ.AppendLine(" + RIGHT('00' + CONVERT (VARCHAR, AVG (DATEDIFF(SECOND, AVERAGE.TMIN, AVERAGE.TMAX)) % 60), 2) + 's' AS Tempo ")
        ' The inner query gives one row per occurrence, with the earliest start and latest end
        ' over the items that either start with event t1 or end with event t2.
        sqlQ.AppendLine(" FROM ( SELECT ")
        sqlQ.AppendLine(" TEMPO_RESPOSTA.OCORRENCIA_ID, ")
        sqlQ.AppendLine(" MIN(TEMPO_RESP_ITENS.COD_EVENTO_INICIO) AS EvINI, ")
        sqlQ.AppendLine(" MAX(TEMPO_RESP_ITENS.COD_EVENTO_FIM) AS EvFIM, ")
        sqlQ.AppendLine(" MIN(TEMPO_RESP_ITENS.DT_INICIO_EVENTO) AS TMIN, ")
        sqlQ.AppendLine(" MAX(TEMPO_RESP_ITENS.DT_FINAL_EVENTO) AS TMAX ")
        sqlQ.AppendLine(" FROM TEMPO_RESPOSTA INNER JOIN ")
        sqlQ.AppendLine(" TEMPO_RESP_ITENS ON TEMPO_RESPOSTA.COD_TEMPO_RESP = TEMPO_RESP_ITENS.COD_TEMPO_RESP ")
        sqlQ.AppendLine(" INNER JOIN Ocorrencia ON Ocorrencia.OcorrenciaID = TEMPO_RESPOSTA.OCORRENCIA_ID ")
        ' Month mode matches DT_INICIO by month only, and day mode by day and month, leaving the
        ' year to the @dtInicio/@dtFim range.
        If isMes Then
            sqlQ.AppendLine(" WHERE     (TEMPO_RESP_ITENS.COD_EVENTO_INICIO IN (" & t1 & ") OR TEMPO_RESP_ITENS.COD_EVENTO_FIM IN (" & t2 & ")) AND (DATEPART(MONTH, TEMPO_RESPOSTA.DT_INICIO) = " & contador & " AND TEMPO_RESP_ITENS.ATIVO IN (" & itemAtivo & ")) ")
        Else
            sqlQ.AppendLine(" WHERE     (TEMPO_RESP_ITENS.COD_EVENTO_INICIO IN (" & t1 & ") OR TEMPO_RESP_ITENS.COD_EVENTO_FIM IN (" & t2 & ")) AND (DATEPART(DAY, TEMPO_RESPOSTA.DT_INICIO) = " & contador & " AND (DATEPART(MONTH, TEMPO_RESPOSTA.DT_INICIO)) = " & mes & " AND TEMPO_RESP_ITENS.ATIVO IN (" & itemAtivo & ")) ")
        End If
        ' As in the other reports, the filter is added only when the list has more than one
        ' character, so '0' (TODOS) and an empty list skip it.
        If municipioIn.Length > 1 Then
            sqlQ.AppendLine(" AND Ocorrencia.MunicipioID IN (" & ListaNumerica(municipioIn) & ")")
        End If

        ' Both bounds are bound exactly as the caller passes them.
        sqlQ.AppendLine(" AND TEMPO_RESPOSTA.DT_INICIO >= @dtInicio AND TEMPO_RESPOSTA.DT_INICIO <= @dtFim ")
        ' Call type 2 is excluded from every stage except end event 12, which keeps only type 2.
        If t2 <> 12 Then
            sqlQ.AppendLine(" AND Ocorrencia.LigacaoTPID NOT IN (2) ")
        Else
            sqlQ.AppendLine(" AND Ocorrencia.LigacaoTPID IN (2) ")
        End If

        sqlQ.AppendLine(" AND TEMPO_RESPOSTA.ATIVO = 1 ")

        sqlQ.AppendLine(" GROUP BY TEMPO_RESPOSTA.OCORRENCIA_ID ")
        sqlQ.AppendLine(" ) AS AVERAGE ")

        cn = Conexao.AbreConexao
        Dim cmd As New SqlClient.SqlCommand(sqlQ.ToString(), cn)
        cmd.CommandType = CommandType.Text

        cmd.Parameters.Add("@dtInicio", SqlDbType.DateTime)
        cmd.Parameters("@dtInicio").Value = dataInicial

        cmd.Parameters.Add("@dtFim", SqlDbType.DateTime)
        cmd.Parameters("@dtFim").Value = dataFinal

        Return cmd.ExecuteReader(CommandBehavior.CloseConnection)

    End Function

    ''' <summary>
    ''' Maps 1 to 12 to three-letter Portuguese month labels that serve as column names. Any other
    ''' number gives an empty string.
    ''' </summary>
    Friend Shared Function FormataMes(ByVal nuMes As Integer) As String

        Dim nomeMes As String = ""

        Select Case nuMes
            Case 1
                nomeMes = "JAN"
            Case 2
                nomeMes = "FEV"
            Case 3
                nomeMes = "MAR"
            Case 4
                nomeMes = "ABR"
            Case 5
                nomeMes = "MAI"
            Case 6
                nomeMes = "JUN"
            Case 7
                nomeMes = "JUL"
            Case 8
                nomeMes = "AGO"
            Case 9
                nomeMes = "SET"
            Case 10
                nomeMes = "OUT"
            Case 11
                nomeMes = "NOV"
            Case 12
                nomeMes = "DEZ"
        End Select

        Return nomeMes
    End Function

    ''' <summary>
    ''' Metodo que detecta e retorna o ultimo dia do mês
    ''' </summary>
    ''' <param name="DataStr"></param>
    ''' <returns>int</returns>
    Friend Shared Function UltimoDiadoMes(ByVal DataStr As String) As Integer
        ' DataStr is parsed with the current culture, and the first-of-month text built below is
        ' read back the same way, so a day-first culture is assumed.
        Dim dtData As Date = Date.Parse(DataStr)
        Dim dtPrimeiroDia As Date = Date.Parse("01" & dtData.ToString("/MM/yyyy"))
        Dim dtProximoMes As Date = dtPrimeiroDia.AddMonths(1)
        ' Adding one month to the first day and stepping back one day lands on the month's last
        ' day, and its day number is returned. Example: a February in a leap year gives 29.
        Return Convert.ToInt32(dtProximoMes.AddDays(-1).ToString("dd"))
    End Function

    ''' <summary>
    ''' Returns whole days between the two instants, ignoring sign. TimeSpan.Days truncates, so 1
    ''' day and 23 hours gives 1.
    ''' </summary>
    Friend Shared Function DiasEntreDatas(ByVal dataInicio As Date, ByVal dataFinal As Date) As Integer
        Return Math.Abs((dataInicio - dataFinal).Days)
    End Function

    ''' <summary>
    ''' Lists one row per occurrence with the time each response event was reached, newest
    ''' occurrence ID first. Items must both start on or after DtInicial and end on or before
    ''' DtFinal.
    ''' </summary>
    Friend Shared Function TempoRespostaOcorrencia(ByVal qtMunicipio As Integer, ByVal DtInicial As Date, ByVal DtFinal As Date, ByVal municipiosIN As String, ByVal ocoSufix As String) As DataTable

        Dim sqlQuery As New StringBuilder
        sqlQuery.Append(" SELECT  TEMPO_RESPOSTA.OCORRENCIA_ID AS 'Cod Ocorrência',")


        ' Each column pivots one event code through MIN over a CASE that is NULL for other items,
        ' so an occurrence without that event gets NULL. Codes 1, 3, 5, 7 and 9 are read from the
        ' start side, and 2, 4, 6, 8, 10, 11 and 12 from the end side.
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_INICIO When 1 Then TEMPO_RESP_ITENS.DT_INICIO_EVENTO End) AS 'TARM Abertura', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_FIM When 2 Then TEMPO_RESP_ITENS.DT_FINAL_EVENTO End) AS 'TARM Fila', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_INICIO When 3 Then TEMPO_RESP_ITENS.DT_INICIO_EVENTO End) AS 'Médico Captura', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_FIM When 4 Then TEMPO_RESP_ITENS.DT_FINAL_EVENTO End) AS 'Decisão Médica', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_INICIO When 5 Then TEMPO_RESP_ITENS.DT_INICIO_EVENTO End) AS 'Rádio Captura', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_FIM When 6 Then TEMPO_RESP_ITENS.DT_FINAL_EVENTO End) AS 'Evio de Recurso', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_INICIO When 7 Then TEMPO_RESP_ITENS.DT_INICIO_EVENTO End) AS 'Saída da Base', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_FIM When 8 Then TEMPO_RESP_ITENS.DT_FINAL_EVENTO End) AS 'Chegada ao Local', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_INICIO When 9 Then TEMPO_RESP_ITENS.DT_INICIO_EVENTO End) AS 'Saída do Local', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_FIM When 10 Then TEMPO_RESP_ITENS.DT_FINAL_EVENTO End) AS 'Chegada no Destino', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_FIM When 11 Then TEMPO_RESP_ITENS.DT_FINAL_EVENTO End) AS 'Liberação do Recurso', ")
        sqlQuery.Append(" Min(Case TEMPO_RESP_ITENS.COD_EVENTO_FIM When 12 Then TEMPO_RESP_ITENS.DT_FINAL_EVENTO End) AS 'Trote' ")

        sqlQuery.Append(" FROM TEMPO_RESP_ITENS INNER JOIN ")
        sqlQuery.Append(" TEMPO_RESPOSTA ON TEMPO_RESP_ITENS.COD_TEMPO_RESP = TEMPO_RESPOSTA.COD_TEMPO_RESP ")

        ' Ocorrencia is joined only for the municipality filter; a list of one character or none
        ' ('0' for TODOS) leaves out both the join and the filter.
        If municipiosIN.Length > 1 Then
            sqlQuery.AppendLine(" INNER JOIN Ocorrencia ON Ocorrencia.OcorrenciaID = TEMPO_RESPOSTA.OCORRENCIA_ID ")
        End If

        ' Both bounds test the same item, so an item that started before DtInicial or ended after
        ' DtFinal is left out entirely, and its event column can come back NULL.
        sqlQuery.Append(" WHERE (TEMPO_RESP_ITENS.DT_INICIO_EVENTO  >= @dataInicial) AND (TEMPO_RESP_ITENS.DT_FINAL_EVENTO  <= @dataFinal) ")
        sqlQuery.Append(" AND TEMPO_RESPOSTA.ATIVO = 1 ")
        If municipiosIN.Length > 1 Then
            sqlQuery.AppendLine(" AND Ocorrencia.MunicipioID IN (" & ListaNumerica(municipiosIN) & ") ")
        End If

        ' The wildcard sits before the parameter, so only IDs ending in ocoSufix match. Example:
        ' suffix '23' keeps IDs ending in 23, and a one-character suffix adds no filter.
        If ocoSufix.Length > 1 Then
            sqlQuery.Append(" AND  TEMPO_RESPOSTA.OCORRENCIA_ID LIKE '%' + @ocoSufix")
        End If


        sqlQuery.Append(" GROUP BY TEMPO_RESPOSTA.OCORRENCIA_ID ")
        sqlQuery.AppendLine(" ORDER BY TEMPO_RESPOSTA.OCORRENCIA_ID DESC ")

        Dim cn As SqlConnection = Conexao.AbreConexao
        Dim cmd As New SqlClient.SqlCommand(sqlQuery.ToString(), cn)
        cmd.CommandType = CommandType.Text

        cmd.Parameters.Add("@dataInicial", SqlDbType.DateTime)
        cmd.Parameters("@dataInicial").Value = DtInicial

        cmd.Parameters.Add("@dataFinal", SqlDbType.DateTime)
        cmd.Parameters("@dataFinal").Value = DtFinal

        ' The parameter is added under the same length test as the clause above, so it exists
        ' exactly when the text names it.
        If ocoSufix.Length > 1 Then
            cmd.Parameters.Add("@ocoSufix", SqlDbType.VarChar).Value = ocoSufix
        End If

        ' This uses the same reader pattern as EnvioVeiculos, so no rows means a table without
        ' columns.
        Dim rd As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim dt As New DataTable

        If rd.HasRows Then
            dt.Load(rd)
        End If
        rd.Close()

        Return dt
    End Function

    ''' <summary>
    ''' Metodo que emite relatorio de log de usuarios
    ''' </summary>
    ''' <param name="DtInicial"></param>
    ''' <param name="DtFinal"></param>
    ''' <param name="ProfissionalTP"></param>
    ''' <returns></returns>
    Friend Shared Function UsuarioLogs(ByVal DtInicial As Date, ByVal DtFinal As Date, ByVal ProfissionalTP As String) As DataTable
        ' Lists operator login sessions whose start falls in the range, newest first, with name,
        ' nickname and professional type.
        Dim sqlQuery As New StringBuilder
        sqlQuery.AppendLine(" SELECT OperadoresDados.OperadorNM, OperadoresLogs.LogIniDT, OperadoresLogs.LogSaiDT, ProfissionalTP.ProfissionalTP, OperadoresDados.OperadorApelido ")
        sqlQuery.AppendLine(" FROM OperadoresDados INNER JOIN ")
        sqlQuery.AppendLine(" ProfissionalTP ON OperadoresDados.ProfisionalTP = ProfissionalTP.ProfissionalTP INNER JOIN ")
        sqlQuery.AppendLine(" OperadoresLogs ON OperadoresDados.OperadorID = OperadoresLogs.OperadorID ")
        ' BETWEEN includes both ends, so a DtFinal at midnight leaves out logins later that day.
        sqlQuery.AppendLine(" WHERE (OperadoresLogs.LogIniDT between (@dataInicial) AND (@dataFinal)) ")

        ' A numeric ProfissionalTP such as '0' adds no filter. Otherwise the single parameter
        ' inside IN matches the whole string as one value, so a comma list is not split.
        If Not IsNumeric(ProfissionalTP) Then
            sqlQuery.AppendLine(" AND OperadoresDados.ProfisionalTP IN (@ProfissionalTP) ")
        End If
        sqlQuery.AppendLine(" ORDER BY LogIniDT DESC ")

        Dim cn As SqlConnection = Conexao.AbreConexao

        Dim cmd As New SqlCommand(sqlQuery.ToString(), cn)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@dataInicial", SqlDbType.DateTime).Value = DtInicial
        cmd.Parameters.Add("@dataFinal", SqlDbType.DateTime).Value = DtFinal
        ' The parameter is bound on every call, and when the filter is absent the query text does
        ' not reference it.
        cmd.Parameters.Add("@ProfissionalTP", SqlDbType.VarChar).Value = ProfissionalTP

        Dim rd As SqlDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim dt As New DataTable

        If rd.HasRows Then
            dt.Load(rd)
        End If
        rd.Close()
        Return dt
    End Function

    ''' <summary>
    ''' Counts finished occurrences per municipality across the period columns, joined to victims,
    ''' type and motive, with optional motive and sex filters. ROLLUP adds the 'zTOTAL' row.
    ''' </summary>
    Friend Shared Function MotivoGenero(ByVal dataInicial As Date, ByVal dataFinal As Date, ByVal municipiosIN As String, ByVal motivoID As Integer, ByVal generoID As String) As DataTable
        Dim sqlQuery As New StringBuilder
        sqlQuery.AppendLine(" SELECT  COALESCE (MUNICIPIO, 'zTOTAL') AS MUNICÍPIO, ")
        sqlQuery.Append(Relatorio.DiasMesInSelect(dataInicial, dataFinal))
        sqlQuery.AppendLine(" FROM Ocorrencia")
        sqlQuery.AppendLine("    INNER JOIN TBS_Municipios_IBGE")
        sqlQuery.AppendLine("    ON Ocorrencia.MunicipioID = TBS_Municipios_IBGE.Cod_Municipio")
        ' Joining Vitimas makes each victim row a counted unit, so an occurrence with two victims
        ' adds 2.
        sqlQuery.AppendLine("    INNER JOIN Vitimas")
        sqlQuery.AppendLine("    ON Ocorrencia.OcorrenciaID = Vitimas.OcorrenciaID")
        ' The inner joins to Tipo and Motivo drop occurrences whose TipoID or MotivoID has no
        ' matching row.
        sqlQuery.AppendLine("    INNER JOIN Tipo")
        sqlQuery.AppendLine("    ON Ocorrencia.TipoID = Tipo.TipoID")
        sqlQuery.AppendLine("    INNER JOIN Motivo")
        sqlQuery.AppendLine("    ON Ocorrencia.MotivoID = Motivo.MotivoID")
        sqlQuery.AppendLine("    RIGHT OUTER JOIN TBS_Sexo")
        sqlQuery.AppendLine("    ON Vitimas.Sexo = TBS_Sexo.SexoCOD")
        sqlQuery.AppendLine("WHERE")
        sqlQuery.AppendLine("(Ocorrencia.OcorrenciaFinalDT IS NOT NULL)")
        sqlQuery.AppendLine("AND (Ocorrencia.OcorrenciaFinalDT >= @dataInicial)")
        sqlQuery.AppendLine("AND (Ocorrencia.OcorrenciaFinalDT <= @dataFinal)")

        ' motivoID 0 means no motive filter, and the parameter is added under the same test
        ' further down.
        If motivoID <> 0 Then
            sqlQuery.AppendLine("AND (Ocorrencia.motivoID = @motivoID)")
        End If

        ' generoID "0" means no sex filter. The test compares strings, so "00" would still apply
        ' the filter.
        If generoID <> "0" Then
            sqlQuery.AppendLine("AND (TBS_Sexo.SexoCOD = @generoID)")
        End If

        sqlQuery.AppendLine("AND (Ocorrencia.MunicipioID IS NOT NULL)")

        If municipiosIN.Length > 1 Then
            sqlQuery.AppendLine(" AND (Ocorrencia.MunicipioID IN (" & ListaNumerica(municipiosIN) & ")) ")
        End If

        sqlQuery.AppendLine(" GROUP BY TBS_Municipios_IBGE.MUNICIPIO   WITH ROLLUP ")

        Dim cn As SqlConnection = Conexao.AbreConexao()
        Dim cmd As New SqlCommand(sqlQuery.ToString(), cn)
        Dim sqlAd As New SqlDataAdapter
        cmd.CommandType = CommandType.Text


        cmd.Parameters.Add("@dataInicial", SqlDbType.DateTime).Value = dataInicial
        cmd.Parameters.Add("@dataFinal", SqlDbType.DateTime).Value = dataFinal

        If motivoID <> 0 Then
            cmd.Parameters.Add("@motivoID", SqlDbType.Int).Value = motivoID
        End If

        If generoID <> "0" Then
            cmd.Parameters.Add("@generoID", SqlDbType.NVarChar).Value = generoID
        End If

        Dim dt As New DataTable
        Try

            sqlAd.SelectCommand = cmd
            sqlAd.Fill(dt)
            Return dt
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            sqlAd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Mantem apenas digitos, virgulas e espacos de uma lista de codigos usada em clausulas IN
    ''' </summary>
    Private Shared Function ListaNumerica(ByVal lista As String) As String
        ' Filters the text character by character. Example: '12, 34;5' becomes '12, 345', because
        ' the semicolon is dropped and the digits on either side join.
        Return New String(lista.Where(Function(ch) (ch >= "0"c AndAlso ch <= "9"c) OrElse ch = ","c OrElse ch = " "c).ToArray())
    End Function
#End Region
End Class
End Namespace
