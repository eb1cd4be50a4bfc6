''' <summary>
''' Shared helpers that build, check and reformat date-time text for a set of seven related
''' timestamps, held as loose strings in which "null" or empty means no value. ConverteData turns
''' day-first text into a quoted year-first string; each Valida_ function passes all seven values
''' through it and builds the current time in the same quoted layout. That lets each Valida_
''' function order timestamps with plain string comparison. Each Valida_ function checks one
''' timestamp against the clock and then against some of the others, stops at the first broken rule
''' and returns "ok" or that rule's message. ValidaData checks the shape and ranges of a 14-digit
''' input, and FormatData and FormataData_PosOco reformat text through DateTime parsing.
''' </summary>
Public Class util
    ''' <summary>
    ''' Returns the current date as day, Portuguese month abbreviation and year separated by
    ''' slashes, with no zero padding, so day 5 of month 3 gives "5/mar/" followed by the four-digit
    ''' year.
    ''' </summary>
    Public Shared Function ver_data() As String
        Dim strData As String
        Dim ano As Integer
        Dim mes As Integer
        Dim dia As Integer
        Dim strMes As String = ""
        Dim strDia As String

        '
        'BUSCA O ANO, MÊS E O DIA CORRENTE
        '

        ano = Year(Now)
        mes = Month(Now)
        dia = Day(Now)
        '
        'VERIFICA O MÊS CORRENTE E "TRADUZ" O NÚMERO REFERENTE AO MÊS PARA TEXTO
        '
        Select Case mes
            ' Month(Now) is always 1 to 12, so exactly one case matches and strMes is never left
            ' empty.
            Case 1
                strMes = "jan"
            Case 2
                strMes = "fev"
            Case 3
                strMes = "mar"
            Case 4
                strMes = "abr"
            Case 5
                strMes = "mai"
            Case 6
                strMes = "jun"
            Case 7
                strMes = "jul"
            Case 8
                strMes = "ago"
            Case 9
                strMes = "set"
            Case 10
                strMes = "out"
            Case 11
                strMes = "nov"
            Case 12
                strMes = "dez"
        End Select
        '
        'MONTA A DATA CORRENTE
        '
        strData = CStr(dia) & "/" & strMes & "/" & CStr(ano)

        ' Day and month are not padded, so this text varies in width and does not sort in date
        ' order; it is for display, not for the comparisons below.
        Return strData
    End Function
    ''' <summary>
    ''' Returns "ok" only when the input, with its separators removed, is exactly 14 characters read
    ''' as ddmmyyyyhhmmss and every part passes the range checks and IsDate; any other input returns
    ''' an empty string.
    ''' </summary>
    Public Shared Function ValidaData(strData) As String
        Dim strMes As String
        Dim strDia As String
        Dim strAno As String
        Dim strHora As String
        Dim strMinuto As String
        Dim strSegundo As String
        Dim intErro As Integer

        intErro = 0
        ' Setting the return value to "" first means every path that does not reach the "ok"
        ' assignment returns empty text.
        ValidaData = ""

        ' Slashes, colons, spaces and apostrophes are stripped so "dd/mm/yyyy hh:mm:ss", with or
        ' without surrounding quotes, collapses to 14 digits.
        strData = Replace(strData, "/", "")
        strData = Replace(strData, ":", "")
        strData = Replace(strData, " ", "")
        strData = Replace(strData, "'", "")

        strData = Trim(strData)

        ' Any other length, such as a date with no time part (8 characters), skips all checks and
        ' returns "".
        If (Len(strData) = 14) Then
            ' Fixed positions assume day first: characters 1-2 day, 3-4 month, 5-8 year, 9-10
            ' hour, 11-12 minute, 13-14 second.
            strDia = Mid(strData, 1, 2)
            strMes = Mid(strData, 3, 2)
            strAno = Mid(strData, 5, 4)
            strHora = Mid(strData, 9, 2)
            strMinuto = Mid(strData, 11, 2)
            strSegundo = Mid(strData, 13, 2)

            ' These are string comparisons; with the lengths fixed, two-digit parts compare like
            ' numbers, so "2002" < "2003" rejects the year and month "13" > "12" rejects the
            ' month.
            If (Len(strAno) = 4 AndAlso strAno < "2003") Then intErro = 1
            If (Len(strMes) = 2) AndAlso Not (strMes >= "01" And strMes <= "12") Then intErro = 1
            If (Len(strDia) = 2) AndAlso Not (strDia >= "01" And strDia <= "31") Then intErro = 1
            If (Len(strHora) = 2) AndAlso Not (strHora >= "00" And strHora <= "23") Then intErro = 1
            If (Len(strMinuto) = 2) AndAlso Not (strMinuto >= "00" And strMinuto <= "59") Then intErro = 1
            If (Len(strSegundo) = 2) AndAlso Not (strSegundo >= "00" And strSegundo <= "59") Then intErro = 1

            ' The range checks alone let day 31 pass in month 04; rebuilding the text year-first
            ' and calling IsDate rejects such impossible calendar days.
            If (intErro = 0) AndAlso (IsDate(strAno & "/" & strMes & "/" & strDia & " " & strHora & ":" & strMinuto & ":" & strSegundo)) Then
                ValidaData = "ok"
            End If

        End If

    End Function
    ''' <summary>
    ''' Checks the destination-arrival value against the current time, team dispatch, base
    ''' departure, return to base, base arrival, local arrival and local departure, and returns "ok"
    ''' or the first failing message.
    ''' </summary>
    Public Shared Function Valida_ChegadaDestino(strSaidaBaseDT, strChegadaLocalDT, strSaidaLocalDT, strChegadaDestinoDT, strRetornoBaseDT, strChegadaBaseDT, strEnvioDT)
        Dim strDataAtual As String
        Dim strErro As String = ""

        '
        'CONVERTE TODAS AS DATAS PARA PODER COMPARAR
        '
        If ((strSaidaBaseDT <> "null") And (strSaidaBaseDT <> "")) Then
            ' Both the text "null" and empty text mean no value; they become "" so the Len checks
            ' below skip that comparison, while any other value is rewritten by ConverteData into
            ' quoted year-first form.
            strSaidaBaseDT = ConverteData(strSaidaBaseDT)
        Else
            strSaidaBaseDT = ""
        End If

        If ((strChegadaLocalDT <> "null") And (strChegadaLocalDT <> "")) Then
            strChegadaLocalDT = ConverteData(strChegadaLocalDT)
        Else
            strChegadaLocalDT = ""
        End If

        If ((strSaidaLocalDT <> "null") And (strSaidaLocalDT <> "")) Then
            strSaidaLocalDT = ConverteData(strSaidaLocalDT)
        Else
            strSaidaLocalDT = ""
        End If

        If ((strChegadaDestinoDT <> "null") And (strChegadaDestinoDT <> "")) Then
            strChegadaDestinoDT = ConverteData(strChegadaDestinoDT)
        Else
            strChegadaDestinoDT = ""
        End If

        If ((strRetornoBaseDT <> "null") And (strRetornoBaseDT <> "")) Then
            strRetornoBaseDT = ConverteData(strRetornoBaseDT)
        Else
            strRetornoBaseDT = ""
        End If

        If ((strChegadaBaseDT <> "null") And (strChegadaBaseDT <> "")) Then
            strChegadaBaseDT = ConverteData(strChegadaBaseDT)
        Else
            strChegadaBaseDT = ""
        End If

        If ((strEnvioDT <> "null") And (strEnvioDT <> "")) Then
            strEnvioDT = ConverteData(strEnvioDT)
        Else
            strEnvioDT = ""
        End If

        '
        'PEGA A DATA ATUAL E CONVERTE
        '
        strDataAtual = "'" & Year(Now) & "/" & Right("00" & Month(Now), 2) & "/" & Right("00" & Day(Now), 2) & " " & Right("00" & Hour(Now), 2) & ":" & Right("00" & Minute(Now), 2) & ":" & Right("00" & Second(Now), 2) & "'"

        ' strDataAtual uses the same quoted yyyy/mm/dd hh:mm:ss layout, with Right("00" & n, 2)
        ' padding month 3 to "03", so string order here matches time order. A missing destination
        ' arrival sets "SD", which blocks every later check and still ends as "ok".
        If (Len(strChegadaDestinoDT) <> 0) Then
            ' Equal to the current second passes; only a later time fails.
            If (Not strChegadaDestinoDT <= strDataAtual) Then
                strErro = "DATA CHEGADA DESTINO >= DATA DO SISTEMA"
            End If
        Else
            strErro = "SD"
        End If

        ' Each rule runs only while strErro is still empty, so the first broken rule wins and its
        ' message is the one returned.
        If (strErro = "") Then
            If (Not Len(strEnvioDT) = 0) Then
                ' Dispatch must not be later than destination arrival; equal values pass.
                If (Not strChegadaDestinoDT >= strEnvioDT) Then
                    strErro = "DATA CHEGADA DESTINO <= DATA DO ENVIO DA EQUIPE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strSaidaBaseDT) = 0) Then
                If (Not strChegadaDestinoDT >= strSaidaBaseDT) Then
                    strErro = "DATA CHEGADA DESTINO < DATA SAÍDA DA BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strRetornoBaseDT) = 0) Then
                ' Destination arrival may equal but not pass the return-to-base time, and the next
                ' block applies the same upper bound with the base-arrival time.
                If (Not strChegadaDestinoDT <= strRetornoBaseDT) Then
                    strErro = "DATA CHEGADA DESTINO > DATA RETORNO A BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strChegadaBaseDT) = 0) Then
                If (Not strChegadaDestinoDT <= strChegadaBaseDT) Then
                    strErro = "DATA CHEGADA DESTINO > DATA CHEGADA NA BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strChegadaLocalDT) = 0) Then
                ' Destination arrival must be at or after both local arrival and local departure.
                If (Not strChegadaDestinoDT >= strChegadaLocalDT) Then
                    strErro = "DATA CHEGADA DESTINO < DATA CHEGADA LOCAL"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strSaidaLocalDT) = 0) Then
                If (Not strChegadaDestinoDT >= strSaidaLocalDT) Then
                    strErro = "DATA CHEGADA DESTINO < DATA SAÍDA LOCAL"
                End If
            End If
        End If


        ' "SD" (subject value absent) is treated as success, so callers only ever see "ok" or one
        ' of the messages above.
        If (strErro = "") Then
            Valida_ChegadaDestino = "ok"
        ElseIf (strErro = "SD") Then
            Valida_ChegadaDestino = "ok"
        Else
            Valida_ChegadaDestino = strErro
        End If

    End Function
    ''' <summary>
    ''' Same conversion and first-failure pattern as Valida_ChegadaDestino, with local arrival as
    ''' the subject: not after now, not before dispatch or base departure, and not after return to
    ''' base, base arrival or local departure.
    ''' </summary>
    Public Shared Function Valida_ChegadaLocal(strSaidaBaseDT, strChegadaLocalDT, strSaidaLocalDT, strChegadaDestinoDT, strRetornoBaseDT, strChegadaBaseDT, strEnvioDT)
        Dim strDataAtual As String
        Dim strErro As String = ""

        '
        'CONVERTE TODAS AS DATAS PARA PODER COMPARAR
        '
        If ((strSaidaBaseDT <> "null") And (strSaidaBaseDT <> "")) Then
            strSaidaBaseDT = ConverteData(strSaidaBaseDT)
        Else
            strSaidaBaseDT = ""
        End If

        If ((strChegadaLocalDT <> "null") And (strChegadaLocalDT <> "")) Then
            ' The subject value goes through the same "null" or empty rule as the others, so a
            ' missing local arrival becomes "" and then "SD".
            strChegadaLocalDT = ConverteData(strChegadaLocalDT)
        Else
            strChegadaLocalDT = ""
        End If

        If ((strSaidaLocalDT <> "null") And (strSaidaLocalDT <> "")) Then
            strSaidaLocalDT = ConverteData(strSaidaLocalDT)
        Else
            strSaidaLocalDT = ""
        End If

        If ((strChegadaDestinoDT <> "null") And (strChegadaDestinoDT <> "")) Then
            strChegadaDestinoDT = ConverteData(strChegadaDestinoDT)
        Else
            strChegadaDestinoDT = ""
        End If

        If ((strRetornoBaseDT <> "null") And (strRetornoBaseDT <> "")) Then
            strRetornoBaseDT = ConverteData(strRetornoBaseDT)
        Else
            strRetornoBaseDT = ""
        End If

        If ((strChegadaBaseDT <> "null") And (strChegadaBaseDT <> "")) Then
            strChegadaBaseDT = ConverteData(strChegadaBaseDT)
        Else
            strChegadaBaseDT = ""
        End If

        If ((strEnvioDT <> "null") And (strEnvioDT <> "")) Then
            strEnvioDT = ConverteData(strEnvioDT)
        Else
            strEnvioDT = ""
        End If

        '
        'PEGA A DATA ATUAL E CONVERTE
        '
        strDataAtual = "'" & Year(Now) & "/" & Right("00" & Month(Now), 2) & "/" & Right("00" & Day(Now), 2) & " " & Right("00" & Hour(Now), 2) & ":" & Right("00" & Minute(Now), 2) & ":" & Right("00" & Second(Now), 2) & "'"

        '
        'VERIFICA SE A DATA ESTA VAZIA E COMPARA COM A DATA ATUAL
        '
        If (Len(strChegadaLocalDT) <> 0) Then
            ' Compared as quoted year-first strings; a later hour on the same day, e.g.
            ' "...15:00:00" against "...14:59:59", fails.
            If (Not strChegadaLocalDT <= strDataAtual) Then
                strErro = "DATA CHEGADA LOCAL >= DATA DO SISTEMA"
            End If
        Else
            strErro = "SD"
        End If

        If (strErro = "") Then
            If (Not Len(strEnvioDT) = 0) Then
                If (Not strChegadaLocalDT >= strEnvioDT) Then
                    strErro = "DATA CHEGADA LOCAL <= DATA DO ENVIO DA EQUIPE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strSaidaBaseDT) = 0) Then
                If (Not strChegadaLocalDT >= strSaidaBaseDT) Then
                    strErro = "DATA CHEGADA LOCAL < DATA SAÍDA DA BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strRetornoBaseDT) = 0) Then
                ' Local arrival is an upper-bounded value here: return to base, base arrival and
                ' local departure must all be at or after it.
                If (Not strChegadaLocalDT <= strRetornoBaseDT) Then
                    strErro = "DATA CHEGADA LOCAL > DATA RETORNO A BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strChegadaBaseDT) = 0) Then
                If (Not strChegadaLocalDT <= strChegadaBaseDT) Then
                    strErro = "DATA CHEGADA LOCAL > DATA CHEGADA NA BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strSaidaLocalDT) = 0) Then
                If (Not strChegadaLocalDT <= strSaidaLocalDT) Then
                    strErro = "DATA CHEGADA LOCAL > DATA SAIDA LOCAL"
                End If
            End If
        End If

        ' A missing local arrival ("SD") returns "ok" just like a value that passes every rule.
        If (strErro = "") Then
            Valida_ChegadaLocal = "ok"
        ElseIf (strErro = "SD") Then
            Valida_ChegadaLocal = "ok"
        Else
            Valida_ChegadaLocal = strErro
        End If

    End Function
    ''' <summary>
    ''' Same pattern with base departure as the subject: not after now, not before dispatch, and not
    ''' after local arrival, return to base or base arrival.
    ''' </summary>
    Public Shared Function Valida_SaidaBaseDT(strSaidaBaseDT, strChegadaLocalDT, strSaidaLocalDT, strChegadaDestinoDT, strRetornoBaseDT, strChegadaBaseDT, strEnvioDT)
        Dim strDataAtual As String
        Dim strErro As String = ""

        '
        'CONVERTE TODAS AS DATAS PARA PODER COMPARAR
        '
        If ((strSaidaBaseDT <> "null") And (strSaidaBaseDT <> "")) Then
            strSaidaBaseDT = ConverteData(strSaidaBaseDT)
        Else
            strSaidaBaseDT = ""
        End If

        If ((strChegadaLocalDT <> "null") And (strChegadaLocalDT <> "")) Then
            strChegadaLocalDT = ConverteData(strChegadaLocalDT)
        Else
            strChegadaLocalDT = ""
        End If

        If ((strSaidaLocalDT <> "null") And (strSaidaLocalDT <> "")) Then
            strSaidaLocalDT = ConverteData(strSaidaLocalDT)
        Else
            strSaidaLocalDT = ""
        End If

        If ((strChegadaDestinoDT <> "null") And (strChegadaDestinoDT <> "")) Then
            strChegadaDestinoDT = ConverteData(strChegadaDestinoDT)
        Else
            strChegadaDestinoDT = ""
        End If

        If ((strRetornoBaseDT <> "null") And (strRetornoBaseDT <> "")) Then
            strRetornoBaseDT = ConverteData(strRetornoBaseDT)
        Else
            strRetornoBaseDT = ""
        End If

        If ((strChegadaBaseDT <> "null") And (strChegadaBaseDT <> "")) Then
            strChegadaBaseDT = ConverteData(strChegadaBaseDT)
        Else
            strChegadaBaseDT = ""
        End If

        If ((strEnvioDT <> "null") And (strEnvioDT <> "")) Then
            strEnvioDT = ConverteData(strEnvioDT)
        Else
            strEnvioDT = ""
        End If

        '
        'PEGA A DATA ATUAL E CONVERTE
        '
        strDataAtual = "'" & Year(Now) & "/" & Right("00" & Month(Now), 2) & "/" & Right("00" & Day(Now), 2) & " " & Right("00" & Hour(Now), 2) & ":" & Right("00" & Minute(Now), 2) & ":" & Right("00" & Second(Now), 2) & "'"

        '
        'VERIFICA SE A DATA ESTA VAZIA E COMPARA COM A DATA ATUAL
        '
        If (Len(strSaidaBaseDT) <> 0) Then
            ' An absent base departure skips all comparisons through "SD" and is reported as "ok".
            If (Not strSaidaBaseDT <= strDataAtual) Then
                strErro = "DATA SAÍDA BASE >= DATA DO SISTEMA"
            End If
        Else
            strErro = "SD"
        End If

        If (strErro = "") Then
            If (Not Len(strEnvioDT) = 0) Then
                If (Not strSaidaBaseDT >= strEnvioDT) Then
                    strErro = "DATA SAÍDA BASE <= DATA DO ENVIO DA EQUIPE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strChegadaLocalDT) = 0) Then
                ' Local arrival must be at or after base departure; the message names the pair
                ' with local arrival first.
                If (Not strSaidaBaseDT <= strChegadaLocalDT) Then
                    strErro = "DATA CHEGADA LOCAL < DATA SAÍDA DA BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strRetornoBaseDT) = 0) Then
                If (Not strSaidaBaseDT <= strRetornoBaseDT) Then
                    strErro = "DATA SAÍDA BASE > DATA RETORNO A BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strChegadaBaseDT) = 0) Then
                ' Base arrival must be at or after base departure; equal timestamps pass.
                If (Not strSaidaBaseDT <= strChegadaBaseDT) Then
                    strErro = "DATA CHEGADA BASE < DATA SAÍDA DA BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            Valida_SaidaBaseDT = "ok"
        ElseIf (strErro = "SD") Then
            Valida_SaidaBaseDT = "ok"
        Else
            Valida_SaidaBaseDT = strErro
        End If

    End Function
    ''' <summary>
    ''' Same pattern with local departure as the subject: it must be at or after dispatch, base
    ''' departure and local arrival, and at or before return to base, base arrival and destination
    ''' arrival.
    ''' </summary>
    Public Shared Function Valida_SaidaLocal(strSaidaBaseDT, strChegadaLocalDT, strSaidaLocalDT, strChegadaDestinoDT, strRetornoBaseDT, strChegadaBaseDT, strEnvioDT)
        Dim strDataAtual As String
        Dim strErro As String = ""

        '
        'CONVERTE TODAS AS DATAS PARA PODER COMPARAR
        '
        If ((strSaidaBaseDT <> "null") And (strSaidaBaseDT <> "")) Then
            strSaidaBaseDT = ConverteData(strSaidaBaseDT)
        Else
            strSaidaBaseDT = ""
        End If

        If ((strChegadaLocalDT <> "null") And (strChegadaLocalDT <> "")) Then
            strChegadaLocalDT = ConverteData(strChegadaLocalDT)
        Else
            strChegadaLocalDT = ""
        End If

        If ((strSaidaLocalDT <> "null") And (strSaidaLocalDT <> "")) Then
            strSaidaLocalDT = ConverteData(strSaidaLocalDT)
        Else
            strSaidaLocalDT = ""
        End If

        If ((strChegadaDestinoDT <> "null") And (strChegadaDestinoDT <> "")) Then
            strChegadaDestinoDT = ConverteData(strChegadaDestinoDT)
        Else
            strChegadaDestinoDT = ""
        End If

        If ((strRetornoBaseDT <> "null") And (strRetornoBaseDT <> "")) Then
            strRetornoBaseDT = ConverteData(strRetornoBaseDT)
        Else
            strRetornoBaseDT = ""
        End If

        If ((strChegadaBaseDT <> "null") And (strChegadaBaseDT <> "")) Then
            strChegadaBaseDT = ConverteData(strChegadaBaseDT)
        Else
            strChegadaBaseDT = ""
        End If

        If ((strEnvioDT <> "null") And (strEnvioDT <> "")) Then
            strEnvioDT = ConverteData(strEnvioDT)
        Else
            strEnvioDT = ""
        End If

        '
        'PEGA A DATA ATUAL E CONVERTE
        '
        strDataAtual = "'" & Year(Now) & "/" & Right("00" & Month(Now), 2) & "/" & Right("00" & Day(Now), 2) & " " & Right("00" & Hour(Now), 2) & ":" & Right("00" & Minute(Now), 2) & ":" & Right("00" & Second(Now), 2) & "'"

        '
        'VERIFICA SE A DATA ESTA VAZIA E COMPARA COM A DATA ATUAL
        '
        If (Len(strSaidaLocalDT) <> 0) Then
            ' Local departure is compared with the current time first; a missing value sets "SD"
            ' and the function returns "ok".
            If (Not strSaidaLocalDT <= strDataAtual) Then
                strErro = "DATA SAÍDA LOCAL >= DATA DO SISTEMA"
            End If
        Else
            strErro = "SD"
        End If

        If (strErro = "") Then
            If (Not Len(strEnvioDT) = 0) Then
                If (Not strSaidaLocalDT >= strEnvioDT) Then
                    strErro = "DATA SAÍDA LOCAL <= DATA DO ENVIO DA EQUIPE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strSaidaBaseDT) = 0) Then
                ' Lower bound from base departure; the later blocks add upper bounds from return
                ' to base, base arrival and destination arrival.
                If (Not strSaidaLocalDT >= strSaidaBaseDT) Then
                    strErro = "DATA SAÍDA LOCAL < DATA SAÍDA DA BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strRetornoBaseDT) = 0) Then
                If (Not strSaidaLocalDT <= strRetornoBaseDT) Then
                    strErro = "DATA SAÍDA LOCAL > DATA RETORNO A BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strChegadaBaseDT) = 0) Then
                If (Not strSaidaLocalDT <= strChegadaBaseDT) Then
                    strErro = "DATA SAÍDA LOCAL > DATA CHEGADA NA BASE"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strChegadaDestinoDT) = 0) Then
                If (Not strSaidaLocalDT <= strChegadaDestinoDT) Then
                    strErro = "DATA SAÍDA LOCAL > DATA CHEGADA DESTINO"
                End If
            End If
        End If

        If (strErro = "") Then
            If (Not Len(strChegadaLocalDT) = 0) Then
                ' Last rule: local departure may not precede local arrival, the same ordering
                ' Valida_ChegadaLocal enforces from the other side.
                If (Not strSaidaLocalDT >= strChegadaLocalDT) Then
                    strErro = "DATA SAÍDA LOCAL < DATA CHEGADA LOCAL"
                End If
            End If
        End If

        If (strErro = "") Then
            Valida_SaidaLocal = "ok"
        ElseIf (strErro = "SD") Then
            Valida_SaidaLocal = "ok"
        Else
            Valida_SaidaLocal = strErro
        End If
    End Function
    ''' <summary>
    ''' Rewrites day-first text into "'yyyy/mm/dd hh:mm:ss'", so "dd/mm/yyyy hh:mm:ss" in comes out
    ''' year first with surrounding single quotes; there is no length or range check, which is
    ''' ValidaData's job.
    ''' </summary>
    Public Shared Function ConverteData(strData) As String
        Dim strMes As String
        Dim strDia As String
        Dim strAno As String
        Dim strHora As String
        Dim strMinuto As String
        Dim strSegundo As String
        Dim strDataFinal As String

        ' Apostrophes are stripped too, so quoted day-first input is accepted; the input must
        ' still be day first, because year-first text would be cut at the wrong positions.
        strData = Replace(strData, "/", "")
        strData = Replace(strData, ":", "")
        strData = Replace(strData, " ", "")
        strData = Replace(strData, "'", "")

        strData = Trim(strData)

        ' Mid returns shorter or empty pieces when the text is too short, so short input yields a
        ' malformed string rather than an error.
        strDia = Mid(strData, 1, 2)
        strMes = Mid(strData, 3, 2)
        strAno = Mid(strData, 5, 4)
        strHora = Mid(strData, 9, 2)
        strMinuto = Mid(strData, 11, 2)
        strSegundo = Mid(strData, 13, 2)

        strDataFinal = strAno & "/" & strMes & "/" & strDia & " " & strHora & ":" & strMinuto & ":" & strSegundo
        ' The quotes match the layout of strDataAtual in the Valida_ functions; both sides of
        ' every comparison carry them, so they do not change the ordering.
        ConverteData = "'" & strDataFinal & "'"

    End Function
    ''' <summary>
    ''' Convert.ToDateTime parses with the current culture and throws on text it cannot read. The
    ''' parsed date is returned as text in the year-first layout given by the format string.
    ''' </summary>
    Public Shared Function FormatData(data As String) As String
        ' In the format string MM is the month, mm the minutes and HH the 24-hour clock.
        Return Format(Convert.ToDateTime(data), "yyyy/MM/dd HH:mm:ss")
    End Function
    ''' <summary>
    ''' Returns " - " for empty input; otherwise a short day-and-time label such as "(07) 14:05" for
    ''' day 7 at 14:05.
    ''' </summary>
    Public Shared Function FormataData_PosOco(data As String) As String
        If (data) <> "" Then
            ' Only day, hour and minute are kept, so month and year are dropped from the label;
            ' unparseable text makes Convert.ToDateTime throw.
            Return Format(Convert.ToDateTime(data), "(dd) HH:mm")
        Else
            Return " - "
        End If
    End Function
End Class
