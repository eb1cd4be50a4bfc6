Imports Xunit
Imports COMCRIPTO

Public Class CriptoTests

    <Fact>
    Public Sub Cifra_volta_ao_texto_e_repete_o_mesmo_valor()
        Dim cripto As New clsCripto()
        Dim cifra = cripto.fctCriptografa("senha123")
        Assert.NotEqual("senha123", cifra)
        Assert.Equal(cifra, New clsCripto().fctCriptografa("senha123"))
        Assert.Equal("senha123", cripto.fctDescriptografa(cifra))
    End Sub

End Class
