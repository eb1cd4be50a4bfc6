''' <summary>
''' Turns date-time strings into fixed display text. Each shared function parses its input with
''' Convert.ToDateTime, which uses the current culture and throws on unparseable text. The result is
''' then built by hand: day, month, hour and minute below 10 get a leading zero, and the year is
''' left unpadded. Empty input returns an empty string, and the private constructor leaves the class
''' usable only through its shared functions.
''' </summary>
Public NotInheritable Class DataHr

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Produces day/month/year hour:minute, e.g. day 5, month 3, hour 9 and minute 7 become
    ''' "05/03/" plus the year plus " 09:07". Seconds are dropped. Null, empty or whitespace-only
    ''' input returns "" without parsing.
    ''' </summary>
    Public Shared Function FormataDH(ByVal stringDthr As String) As String
        Dim dataHora As String

        If Not String.IsNullOrWhiteSpace(stringDthr) Then

            Dim dthr As Date = Convert.ToDateTime(stringDthr)

            If dthr.Day < 10 Then
                dataHora = "0" & dthr.Day & "/"
            Else
                dataHora = dthr.Day & "/"
            End If

            If dthr.Month < 10 Then
                dataHora = dataHora & "0" & dthr.Month & "/" & dthr.Year
            Else
                dataHora = dataHora & dthr.Month & "/" & dthr.Year
            End If

            If dthr.Hour < 10 Then
                dataHora = dataHora & " 0" & dthr.Hour
            Else
                dataHora = dataHora & " " & dthr.Hour
            End If

            If dthr.Minute < 10 Then
                dataHora = dataHora & ":0" & dthr.Minute
            Else
                dataHora = dataHora & ":" & dthr.Minute
            End If
        Else
            dataHora = ""
        End If

        Return dataHora

    End Function

    Public Shared Function FormataData(ByVal stringDthr As String) As String
        Dim dataHora As String

        ' Nothing compares equal to "" in Visual Basic, so this test rejects both null and empty
        ' input. Unlike FormataDH, a string of only spaces gets past this test and is parsed.
        If stringDthr <> "" And stringDthr IsNot Nothing Then

            Dim dthr As Date = Convert.ToDateTime(stringDthr)

            If dthr.Day < 10 Then
                dataHora = "0" & dthr.Day & "/"
            Else
                dataHora = dthr.Day & "/"
            End If

            If dthr.Month < 10 Then
                dataHora = dataHora & "0" & dthr.Month & "/" & dthr.Year
            Else
                dataHora = dataHora & dthr.Month & "/" & dthr.Year
            End If

        Else
            dataHora = ""
        End If

        Return dataHora

    End Function

    Public Shared Function FormataHora(ByVal stringDthr As String) As String
        Dim dataHora As String = ""

        ' The result begins with a space, e.g. hour 9 and minute 7 give " 09:07", because it is
        ' built from the same pieces FormataDH appends after the date.
        If stringDthr <> "" And stringDthr IsNot Nothing Then

            Dim dthr As Date = Convert.ToDateTime(stringDthr)

            If dthr.Hour < 10 Then
                dataHora = dataHora & " 0" & dthr.Hour
            Else
                dataHora = dataHora & " " & dthr.Hour
            End If

            If dthr.Minute < 10 Then
                dataHora = dataHora & ":0" & dthr.Minute
            Else
                dataHora = dataHora & ":" & dthr.Minute
            End If
        Else
            dataHora = ""
        End If

        Return dataHora

    End Function

End Class
