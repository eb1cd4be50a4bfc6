Imports Xunit

''' <summary>
''' gravador's recording tags, on an occurrence, its queue rows and an operator the test makes.
''' </summary>
Public Class GravadorTests

    Public Sub New()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("pt-BR")
    End Sub

    <Fact>
    Public Sub Etiquetas_de_entrada_fim_e_login()
        Dim id = Banco.NovaOcorrenciaID()
        Operadores.Cria("TARM", 0)
        Dim operador = Operadores.UltimoID.ToString
        ' CODIGO-CNES is trimmed, left-padded with zeros to ten characters, and followed by the
        ' last four characters of the operator id. For example, "123" and operator "1045" give
        ' "00000001231045".
        Dim cnes = Right("0000000000" & Banco.Valor("SELECT Valor FROM ParametrosSistema WHERE Chave = 'CODIGO-CNES'").ToString.Trim, 10) & Right(operador, 4)
        Banco.Executa("INSERT INTO Ocorrencia (OcorrenciaID, DtHr, LigacaoTPID, MunicipioID) VALUES (@id, GETDATE(), 2, 3550308)", "@id", id)
        ' The first position row, at 00:10:03, has origin, destination and read times. The second,
        ' at 00:12:45, has only an origin time.
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, OrigemDTHR, DestinoDTHR, LeituraDTHR) VALUES (@id, @a, @a, @a)", "@id", id, "@a", New DateTime(2024, 1, 1, 0, 10, 3))
        Banco.Executa("INSERT INTO PosicaoOcorrencias (OcorrenciaID, OrigemDTHR) VALUES (@id, @c)", "@id", id, "@c", New DateTime(2024, 1, 1, 0, 12, 45))

        ' Tag "I" with inicioOco "0" uses the stamp of the later row, 20240101001245, and a
        ' lowercase key.
        Assert.Equal("drarovan-garvezo - " & cnes & " [ocorrenciaid=" & id & "_20240101001245_" & cnes & "_0]",
                     gravador.int_drarovan_gravador.drarovan_gravador(id.ToString, operador, "I", "127.0.0.1", "0"))
        ' Tag "F" uses the earlier row's stamp, 20240101001003, with an uppercase key, followed by
        ' the call type, place and operator name.
        Assert.Equal("drarovan-garvezo - " & cnes & "[F][OCORRENCIAID=" & id & "_20240101001003_" & cnes & "_0][tipo=TROTE][local=SÃO PAULO][operadornm=TESTE T" & operador & "]",
                     gravador.int_drarovan_gravador.drarovan_gravador(id.ToString, operador, "F", "127.0.0.1", "0"))
        ' inicioOco given: the whole stamp, year included, comes from the occurrence's position row.
        Assert.Matches("\[ocorrenciaid=" & id & "_2024010100(1003|1245)_" & cnes & "_1\]$",
                       gravador.int_drarovan_gravador.drarovan_gravador(id.ToString, operador, "I", "127.0.0.1", "1"))
        ' Tag "L" with an empty occurrence id gives only the prefix and the code.
        Assert.Equal("drarovan-garvezo - " & cnes, gravador.int_drarovan_gravador.drarovan_gravador("", operador, "L", "127.0.0.1", "0"))
        ' A lowercase "i" matches no tag and returns "[00]".
        Assert.Equal("[00]", gravador.int_drarovan_gravador.drarovan_gravador(id.ToString, operador, "i", "127.0.0.1", "0"))
    End Sub

End Class
