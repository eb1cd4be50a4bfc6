''' <summary>
''' Builds and re-derives 15-character numbers: 14 digits followed by a weighted modulo-11 check
''' character. CalcNumero reserves the next sequence value for a unit in OBS_TAS. It puts 9 or 8 and
''' the unit's NTAS value in front of that value and passes the 14 characters to CalcDigito.
''' ConvertCNS replaces the first character of an existing number with 8 and gets a new check
''' character from the same routine.
''' </summary>
Module Gera_CNS
    Public Function CalcDigito(ByVal CNS As Object, UNICODUNID As Object, CNSTP As Object) As String
        Dim I As Integer, LenCampo As Integer, Soma As Integer, Aux As Object, Resto As Object
        Dim XDigito As String = "", Check As String = ""
        Dim Digito As Object
        ' Input that is not exactly 14 characters, or that has any non-digit character, returns
        ' the text "False" instead of a check character.
        If Len(CNS) = 14 Then
            LenCampo = Len(CNS)
            Check = True
            For I = 1 To LenCampo
                Aux = Mid(CNS, I, 1)
                If Not Char.IsDigit(Aux) Then Check = False
            Next I
            If Check Then
                LenCampo = Len(CNS)
                Soma = 0
                For I = 1 To LenCampo
                    Aux = Mid(CNS, I, 1)
                    ' Weights run from 15 on the first digit down to 2 on the last. For example,
                    ' "10000000000000" sums to 15; 15 Mod 11 = 4, and 11 - 4 gives check digit 7.
                    Soma = Soma + (CInt(Aux) * (LenCampo - I + 2))
                Next I
                Check = Soma Mod 11
                Aux = 11 - Check
                ' Remainder 0 gives 11, which maps to 0. Remainder 1 gives 10, which maps to X.
                ' Any other remainder r gives 11 - r.
                Select Case Aux
                    Case Is = 11
                        XDigito = 0
                    Case Is <> 10
                        XDigito = Aux
                    Case Else
                        XDigito = "X"
                End Select
                If UCase(XDigito) = UCase("x") Then
                    CalcDigito = "X"
                Else
                    CalcDigito = XDigito
                End If
            Else
                CalcDigito = Check
            End If
        Else
            CalcDigito = False
        End If
    End Function
    Public Function CalcNumero(UNICODUNID As Object, CNSTP As Object) As String
        Dim SQL As String = "", Max As Object, Cod_Tipo_Terc As Object, CNS As String, CNSP As Object
        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(Conexao.strconexao())
        Dim da As New SqlClient.SqlDataAdapter(SQL, cn)
        Dim cl As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim ds As New DataSet
        Try
            SQL = "SELECT CNSSEQ, NTAS From OBS_TAS WHERE UNICODUNID = @UNICODUNID"
            da.SelectCommand.Connection = cn
            da.SelectCommand.CommandText = SQL
            da.SelectCommand.Parameters.AddWithValue("@UNICODUNID", UNICODUNID)
            da.Fill(ds, "TAS")
            ' Throws when the unit has no OBS_TAS row. The value read here is the one this call
            ' reserves.
            Max = ds.Tables("TAS").Rows(0)("CNSSEQ")
            Cod_Tipo_Terc = ds.Tables("TAS").Rows(0)("NTAS")
            ds.Tables("TAS").Clear()
            ' For example, a CNSSEQ of 41 is stored as '0000042', while the number built below
            ' still uses the reserved 41.
            SQL = "UPDATE OBS_TAS SET CNSSEQ = '" & Right("0000000" & (Max + 1), 7) & "' WHERE UNICODUNID = @UNICODUNID AND CNSSEQ = @CNSSEQ"
            ' Fill opened and closed the connection by itself, so the connection has to be opened
            ' again for the update.
            cn.Open()
            cl.Connection = cn
            cl.CommandText = SQL
            cl.Parameters.AddWithValue("@UNICODUNID", UNICODUNID)
            cl.Parameters.AddWithValue("@CNSSEQ", Max)
            ' No row changes when another request took this sequence first: start again.
            If cl.ExecuteNonQuery() = 0 Then Return CalcNumero(UNICODUNID, CNSTP)
            If CNSTP = 0 Then
                ' The prefix, NTAS and CNSSEQ must total 14 characters, or CalcDigito returns
                ' "False". For example, a 7-character CNSSEQ needs a 6-character NTAS.
                CNSP = "9" & Cod_Tipo_Terc & Max
            Else
                CNSP = "8" & Cod_Tipo_Terc & Max
            End If
            CNS = CalcDigito(CNSP, UNICODUNID, CNSTP)
            If CNS = "X" Then
                ' The sequence value stays consumed even though no number comes back.
                CalcNumero = "X"
            Else
                CalcNumero = CNSP & CNS
            End If
        Catch
            Throw
        Finally
            da.Dispose()
            ds.Dispose()
            cl.Dispose()
            cn.Dispose()
        End Try
    End Function
    Public Function ConvertCNS(CNSPROV As Object, UNICODUNID As Object)
        Dim CNS As String, CNSAux As String, Digito As String
        Dim AuxA As String, AuxB As String

        ' For example, "912345670000015" becomes "81234567000001", whose check digit is 5, giving
        ' "812345670000015".
        CNSAux = Mid(CNSPROV, 2, 13) '- Remove primeiro numero e digito
        AuxB = "8" & CNSAux

        Digito = CalcDigito(AuxB, UNICODUNID, "1")
        ConvertCNS = AuxB & Digito
    End Function
End Module
