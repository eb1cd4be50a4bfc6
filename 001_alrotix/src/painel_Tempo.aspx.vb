' On first load only, fills five dashboard labels for the current day. Each label starts at a
' "0000" placeholder. Two counts come from DataTables returned by the estat calls. Three TEMPO
' values come from Relatorio.celReader readers, which are loaded into the same shared table. The
' table is cleared between queries so that each read sees only its own row.
Imports System
Imports System.Convert
Imports System.Data.SqlTypes

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Sql

Partial Class painel_tempo
    Inherits System.Web.UI.Page

    Private dtt As DataTable

    ''' <summary>
    ''' Today's date text is joined with a time and parsed back under the server's current culture.
    ''' This gives a window from one second after midnight to one second before the next midnight,
    ''' and every query below uses it.
    ''' </summary>
    Private DtInicioPadrao As DateTime = Convert.ToDateTime(DateTime.Today & " 00:00:01")
    Private DtFinalPadrao As DateTime = Convert.ToDateTime(DateTime.Today & " 23:59:59")

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then


            ' These placeholders stay on screen for any query that returns nothing. An exception
            ' is passed on to the page's error handling.
            lbl_Estat_Ligacoes.Text = "0000"
            lbl_Estat_Trotes.Text = "0000"
            lbl_Esta_TempoResposta.Text = "0000"
            lbl_Estat_Tempo_MR.Text = "0000"
            lbl_Estat_Tempo_TARM.Text = "0000"

            Try

                dtt = alrotix.estat.quantidadeLigacoes(DtInicioPadrao, DtFinalPadrao)

                If dtt.Rows.Count > 0 Then
                    ' Padding and then keeping the last four characters gives a fixed four-digit
                    ' display. A value of 37 becomes "0000037" and then "0037", while a five-digit
                    ' value such as 12345 keeps only "2345".
                    lbl_Estat_Ligacoes.Text = Right("00000" & dtt.Rows(0)("Valor"), 4)
                End If

                dtt.Clear()

                dtt = alrotix.estat.quantidadeTrotes(DtInicioPadrao, DtFinalPadrao)

                If dtt.Rows.Count > 0 Then
                    lbl_Estat_Trotes.Text = Right("00000" & dtt.Rows(0)("Valor"), 4)
                End If

                dtt.Clear()

                Dim reader As SqlDataReader

                reader = Classes.Relatorio.celReader(DtInicioPadrao.Day,
                                                     DtInicioPadrao.Month,
                                                     DtInicioPadrao,
                                                     DtFinalPadrao, 1, 8, 0, False)

                If reader.HasRows Then
                    dtt.Load(reader)
                    If dtt.Rows.Count > 0 Then
                        ' A NULL TEMPO shows the placeholder again. IIf evaluates both arguments,
                        ' so the cell is read either way, but only the chosen value is assigned.
                        lbl_Esta_TempoResposta.Text = IIf(IsDBNull(dtt.Rows(0)("TEMPO")) = True, "0000", dtt.Rows(0)("TEMPO"))
                    End If
                End If
                reader.Close()

                ' Load adds rows to whatever the table already holds. Without this Clear, the next
                ' reader's row would sit after the previous one, and Rows(0) would still show the
                ' earlier TEMPO.
                dtt.Clear()

                reader = Classes.Relatorio.celReader(DtInicioPadrao.Day,
                                                     DtInicioPadrao.Month,
                                                     DtInicioPadrao,
                                                     DtFinalPadrao, 1, 2, 0, False)

                If reader.HasRows Then
                    dtt.Load(reader)
                    If dtt.Rows.Count > 0 Then
                        lbl_Estat_Tempo_TARM.Text = IIf(IsDBNull(dtt.Rows(0)("TEMPO")) = True, "0000", dtt.Rows(0)("TEMPO"))
                    End If
                End If
                reader.Close()

                dtt.Clear()

                reader = Classes.Relatorio.celReader(DtInicioPadrao.Day,
                                                     DtInicioPadrao.Month,
                                                     DtInicioPadrao,
                                                     DtFinalPadrao, 3, 4, 0, False)

                If reader.HasRows Then
                    dtt.Load(reader)
                    If dtt.Rows.Count > 0 Then
                        lbl_Estat_Tempo_MR.Text = IIf(IsDBNull(dtt.Rows(0)("TEMPO")) = True, "0000", dtt.Rows(0)("TEMPO"))
                    End If
                End If
                reader.Close()

                dtt.Clear()

            Catch ex As Exception
                Throw
            End Try
        End If


    End Sub
End Class
