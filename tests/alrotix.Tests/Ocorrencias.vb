''' <summary>
''' Occurrences, victims and dispatches the tests make for themselves, on a day of their own.
''' </summary>
Public Module Ocorrencias

    Private ReadOnly sorteio As New Random()
    Private contador As Integer

    ''' <summary>
    ''' A past day no other test uses: a random day of 1990-2019, emptied of the occurrences a
    ''' previous run left there.
    ''' </summary>
    Public Function DiaLivre() As Date
        Dim dia = New Date(1990, 1, 1).AddDays(sorteio.Next(0, 365 * 30))
        Banco.Executa("DELETE FROM Ocorrencia WHERE DtHr >= @d AND DtHr < @f", "@d", dia, "@f", dia.AddDays(1))
        Return dia
    End Function

    ''' <summary>
    ''' An occurrence of that day (id yyMMdd plus a counter), closed unless told otherwise; its
    ''' confirmed risk is 90 (none yet), as Reg_Ocorrencia opens one.
    ''' </summary>
    Public Function Cria(dtHr As Date, Optional fechada As Boolean = True, Optional ligacaoTP As Integer = 11,
                         Optional motivoID As Object = Nothing, Optional municipioID As Integer = 3550308,
                         Optional telefone As String = "33334444") As Long
        contador += 1
        Dim id = CLng(dtHr.ToString("yyMMdd") & ((sorteio.Next(0, 9000) + contador) Mod 10000).ToString("0000"))
        Banco.Executa("DELETE FROM Ocorrencia WHERE OcorrenciaID = @id", "@id", id)
        Banco.Executa("INSERT INTO Ocorrencia (OcorrenciaID, DtHr, RegistroDT, TelefoneDDD, TelefoneNM, LigacaoTPID, RISCOCOD, MunicipioID, EstadoID, OperadorID, OrigemOcoCOD, MotivoID, OcorrenciaApelido, OcorrenciaFinalDT, Risco_Comprovado) " &
                      "VALUES (@id, @dt, @dt, '11', @tel, @lig, 1, @mun, '35', 1, 1, @motivo, @apelido, @fim, 90)",
                      "@id", id, "@dt", dtHr, "@tel", telefone, "@lig", ligacaoTP, "@mun", municipioID, "@motivo", motivoID,
                      "@apelido", "OCORRENCIA " & id, "@fim", If(fechada, CObj(dtHr.AddMinutes(30)), Nothing))
        Return id
    End Function

    Public Function CriaVitima(ocorrenciaID As Long, sexo As String, idade As Integer, Optional classifVitimaID As Object = Nothing) As Integer
        Return CInt(Banco.Valor("INSERT INTO Vitimas (OcorrenciaID, VitimaNM, Sexo, Idade, IdadeTP, ClassifVitimaID, RegistroDT) VALUES (@id, 'VITIMA TESTE', @sexo, @idade, 1, @classif, GETDATE()) SELECT SCOPE_IDENTITY()",
                                "@id", ocorrenciaID, "@sexo", sexo, "@idade", idade, "@classif", classifVitimaID))
    End Function

    ''' <summary>A look-up row of its own (Motivo, ClassifVitima, ...) with a unique description; returns its id.</summary>
    Public Function CriaItem(tabela As String, colunaDS As String, Optional descricao As String = Nothing) As Integer
        descricao = If(descricao, tabela.ToUpper & " " & sorteio.Next(1, 999999))
        Return CInt(Banco.Valor("INSERT INTO " & tabela & " (" & colunaDS & ", RegAtivo) VALUES (@ds, 1) SELECT SCOPE_IDENTITY()", "@ds", descricao))
    End Function

    ''' <summary>A vehicle of a type sent to the occurrence (request sent, crew link open, movement started).</summary>
    Public Function CriaEnvio(ocorrenciaID As Long, veiculoTP As String, Optional seq As Integer = 1) As Integer
        Dim veiculoID = CInt(Banco.Valor("INSERT INTO Veiculos (VeiculoTP, VeiculoDS, Status, RegAtivo) VALUES (@tp, @ds, 'O', 1) SELECT SCOPE_IDENTITY()",
                                         "@tp", veiculoTP, "@ds", veiculoTP & " " & sorteio.Next(1, 99999)))
        Banco.Executa("INSERT INTO FORMEQUIPE_SolicitacaoVeiculo (OcorrenciaID, VeiculoTP, VeiculoSEQ, RegistroDT, OperadorID, StatusEnvio) VALUES (@id, @tp, @seq, GETDATE(), 1, 1) " &
                      "INSERT INTO FORMEQUIPE_OcorrenciaVeiculoProfissional (OcorrenciaID, VeiculoID, VeiculoSEQ, RegistroDT) VALUES (@id, @v, @seq, GETDATE()) " &
                      "INSERT INTO OcorrenciaMovimentacao (OcorrenciaID, VeiculoSEQ, VeiculoID, EnvioEquipeDT) VALUES (@id, @seq, @v, GETDATE())",
                      "@id", ocorrenciaID, "@tp", veiculoTP, "@seq", seq, "@v", veiculoID)
        Return veiculoID
    End Function

    ''' <summary>
    ''' Gives the occurrence what the records join to: type, motive, origin, street type, address and
    ''' requester (SOLICITANTE TESTE).
    ''' </summary>
    Public Sub Completa(ocorrenciaID As Long)
        Dim tipo = CriaItem("Tipo", "TipoDS")
        Dim motivo = CriaItem("Motivo", "MotivoDS")
        Dim origem = CriaItem("OrigemOco", "OrigemOcoDS")
        Banco.Executa("IF NOT EXISTS (SELECT 1 FROM TBS_TP_Logradouro WHERE Cod = 1) INSERT INTO TBS_TP_Logradouro (Cod, Logradouro, Abreviatura, RegAtivo) VALUES (1, 'RUA', 'R', 1)")
        Banco.Executa("UPDATE Ocorrencia SET TipoID = @t, MotivoID = @m, OrigemOcoCOD = @o, LogradouroTP = 1, Logradouro = 'DAS FLORES', Numero = '10', Bairro = 'CENTRO' WHERE OcorrenciaID = @id " &
                      "INSERT INTO Solicitante (OcorrenciaID, SolicitanteNM, TelefoneDDD, TelefoneNM, MunicipioID) SELECT OcorrenciaID, 'SOLICITANTE TESTE', TelefoneDDD, TelefoneNM, MunicipioID FROM Ocorrencia WHERE OcorrenciaID = @id",
                      "@t", tipo, "@m", motivo, "@o", origem, "@id", ocorrenciaID)
    End Sub

End Module
