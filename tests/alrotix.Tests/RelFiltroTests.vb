Imports Xunit
Imports alrotix.Classes

Public Class RelFiltroTests

    ' As the site runs it: Web.config sets culture pt-BR, and the reports parse dd/MM/yyyy.
    Public Sub New()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("pt-BR")
    End Sub

    <Fact>
    Public Sub DataFinal_de_quinzena_passa_para_o_mes_seguinte()
        ' With "dia", 25/03/2024 ends 14 days later, on 08/04 at 23:59:59; 25/12/2024 crosses into
        ' January of the next year.
        Assert.Equal("08/04/2024 23:59:59", RelFiltro.geraDataFinal("25/03/2024", "dia"))
        Assert.Equal("08/01/2025 23:59:59", RelFiltro.geraDataFinal("25/12/2024", "dia"))
    End Sub

    <Fact>
    Public Sub DataFinal_de_meses_passa_para_o_ano_seguinte()
        ' With "mes", 01/09/2024 gives the last second of February 2025, and 01/02/2024 gives that
        ' of July.
        Assert.Equal("28/02/2025 23:59:59", RelFiltro.geraDataFinal("01/09/2024", "mes"))
        Assert.Equal("31/07/2024 23:59:59", RelFiltro.geraDataFinal("01/02/2024", "mes"))
    End Sub

End Class
