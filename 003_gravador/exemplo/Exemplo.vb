''' <summary>
''' Prints the recording tag of gravador.int_drarovan_gravador for the arguments given:
''' ocorrenciaID operadorID processo IP_Local inicioOco (processo I, F or L).
''' </summary>
Module Exemplo

    Sub Main(ByVal args As String())
        If args.Length < 5 Then
            Console.Error.WriteLine("uso: gravador.Exemplo.exe ocorrenciaID operadorID processo IP_Local inicioOco")
            Environment.Exit(2)
        End If
        Console.WriteLine(gravador.int_drarovan_gravador.drarovan_gravador(args(0), args(1), args(2), args(3), args(4)))
    End Sub

End Module
