Imports Xunit
Imports COMCRIPTO

Public Class CriptoTests

    <Fact>
    Public Sub Cifra_volta_ao_texto_e_repete_o_mesmo_valor()
        Dim cripto As New clsCripto()
        Dim cifra = cripto.fctCriptografa("senha123")
        Assert.NotEqual("senha123", cifra)
        ' A second instance gives the same cipher for the same text, so the output is
        ' deterministic.
        Assert.Equal(cifra, New clsCripto().fctCriptografa("senha123"))
        Assert.Equal("senha123", cripto.fctDescriptografa(cifra))
        Dim alterada = Convert.FromBase64String(cifra)
        ' Flipping the lowest bit of the first decoded byte must make decryption throw a
        ' CryptographicException instead of returning text.
        alterada(0) = alterada(0) Xor CByte(1)
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() cripto.fctDescriptografa(Convert.ToBase64String(alterada)))
    End Sub

End Class
