Imports System.Data.SqlClient

''' <summary>
''' Each call makes its own connection, adapter, dataset and command, so concurrent requests do
''' not share them.
''' </summary>
Module AdmissaoID

    ''' <summary>
    ''' The ID is two year digits, the day of the year plus 400, a four-digit sequence and a check
    ''' digit. For example, day 9 with sequence 7 gives "409" and "0007".
    ''' </summary>
    Public Function GeraAdmissaoID(Unidade) As String
        Dim strsql As String
        Dim objConn As New SqlConnection(Conexao.strconexao())
        Dim da As New SqlDataAdapter(strsql, objConn)
        Dim ds As New DataSet
        Dim objCmd As New SqlCommand
        Try
            'Ano
            Dim Ano As String : Ano = Mid(Year(Now), 3, 2)

            'Dia do Ano
            Dim DiaAno As String : DiaAno = DateDiff(DateInterval.Day, CDate(Year(Now) & "/01/01"), Now)
            ' The day of the year counts from 0 on January 1. Adding 400 maps 0..365 to 400..765,
            ' which keeps this part at three digits.
            DiaAno = CInt(DiaAno) + 400

            'Executar a rotina de busca do incremento do ID Paciente
            objConn.Open()
            strsql = "SELECT ADMISSAOSEQ FROM OBS_PARAMETROS WHERE UNICODUNID = @unidade"
            da.SelectCommand.Connection = objConn
            da.SelectCommand.CommandText = strsql
            da.SelectCommand.Parameters.Clear()
            da.SelectCommand.Parameters.AddWithValue("@unidade", Unidade)
            da.Fill(ds, "ADMISSAOSEQ")
            objConn.Close()

            Dim intGerador As String
            ' Requires an OBS_PARAMETROS row for the unit; Rows(0) throws when there is none.
            Dim Incremento As Integer = ds.Tables("ADMISSAOSEQ").Rows(0).Item("ADMISSAOSEQ")
            ds.Tables("ADMISSAOSEQ").Clear()

            'Updata paramentro admissao sequencial
            objConn.Open()
            ' Only the sequence that was read is moved on; when another request took it first,
            ' no row changes and the generation starts again.
            strsql = "UPDATE OBS_PARAMETROS SET ADMISSAOSEQ = " & Incremento + 1 & " WHERE UNICODUNID = @unidade AND ADMISSAOSEQ = " & Incremento
            objCmd.Connection = objConn
            objCmd.CommandText = strsql
            objCmd.Parameters.Clear()
            objCmd.Parameters.AddWithValue("@unidade", Unidade)
            If objCmd.ExecuteNonQuery() = 0 Then Return GeraAdmissaoID(Unidade)
            objConn.Close()

            ' Keeps only the last four digits: 7 becomes "0007" and 12345 becomes "2345".
            intGerador = Right("0000" & Incremento, 4)
            ' A sequence whose check digit would be X is skipped: the next one is taken instead.
            Dim DV As String = AdmissaoDV(Ano & DiaAno & intGerador, Unidade)
            If DV = "X" Then Return GeraAdmissaoID(Unidade)
            Return Ano & DiaAno & intGerador & DV

        Catch
            Throw
        Finally
            ds.Clear()
            objConn.Close()
            objCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A modulo-11 check digit over a 9-digit string. For 123400005 the weighted sum is 90, 90 Mod
    ''' 11 = 2, and 11 - 2 = 9, so the digit is "9".
    ''' </summary>
    Public Function AdmissaoDV(AdmissaoID, Unidade) As String
        Dim x As Integer
        Dim Soma As Integer
        Dim caractere, fator As Object
        Dim finalStr As String
        ' Only an input of exactly 9 characters, all digits, gets a check digit.
        If Len(AdmissaoID) = 9 Then
            Dim Tamanho As Integer = Len(AdmissaoID)
            AdmissaoDV = True

            For x = 1 To Tamanho
                caractere = Mid(AdmissaoID, x, 1)
                If Not Char.IsDigit(caractere) Then
                    AdmissaoDV = False
                End If
            Next
            If AdmissaoDV Then
                Tamanho = Len(AdmissaoID)
                Soma = 0
                For x = 1 To Tamanho
                    caractere = Mid(AdmissaoID, x, 1)
                    ' For 9 digits the weights run from 10 at the first digit down to 2 at the
                    ' last.
                    Soma = Soma + CInt(caractere) * (Tamanho - x + 2)
                Next
                AdmissaoDV = Soma Mod 11
                fator = 11 - CDbl(AdmissaoDV)

                ' A remainder of 0 gives 11, which is written as "0".
                If fator = 11 Then
                    finalStr = CStr(0)
                ElseIf fator <> 10 Then
                    finalStr = CStr(fator)
                Else
                    finalStr = "X"
                End If

                AdmissaoDV = finalStr
            End If
        Else
            AdmissaoDV = False
        End If

    End Function

End Module
