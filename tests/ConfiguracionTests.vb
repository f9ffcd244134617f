Imports Xunit

Public Class ConfiguracionTests

    <Fact>
    Public Sub LineasDeEncabezadoYCola_SeLeenConSuTextoYSeguardanAparte()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0UI, fiscal.ConfigurarLineasEncabezado(2, "Panadería Ñapa"))
        Assert.Equal(0UI, fiscal.ConfigurarLineasCola(2, "Gracias por su compra"))
        Assert.Equal(0UI, fiscal.ObtenerLineasEncabezado(2))
        Assert.Equal(0UI, fiscal.ObtenerLineasCola(2))
        Assert.Equal("Panaderia Napa", fiscal.RetornoObtenerLineasEncabezado.sLinea)
        Assert.Equal("Gracias por su compra", fiscal.RetornoObtenerLineasCola.sLinea)
    End Sub

    <Fact>
    Public Sub ConfigurarLineasEncabezado_ConTextoVacioBorraLaLinea()
        Dim fiscal = Impresora.Abrir()
        fiscal.ConfigurarLineasEncabezado(3, "Linea tres")
        Assert.Equal(0UI, fiscal.ConfigurarLineasEncabezado(3, ""))
        fiscal.ObtenerLineasEncabezado(3)
        Assert.Equal("", fiscal.RetornoObtenerLineasEncabezado.sLinea)
    End Sub

    <Fact>
    Public Sub ObtenerInfoSD_EntregaSusCampos()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0UI, fiscal.ObtenerInfoSD())
        With fiscal.RetornoObtenerInfoSD
            Assert.Equal("ZZA0000001", .sSerial)
            Assert.Equal("J123456789", .sRif.Trim())
            Assert.Equal(1UI, .uiID)
            Assert.Equal(50UI, .uiEspacio)
            Assert.Equal("8GB", .sTamaño)
        End With
    End Sub

    <Fact>
    Public Sub EstablecerUrl_LaUrlVuelveIgualEnObtenerUrl()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0US, fiscal.EstablecerUrl("http://localhost:8080/api"))
        Assert.Equal(0US, fiscal.ObtenerUrl())
        Assert.Equal("http://localhost:8080/api", fiscal.RetornoObtenerUrl.sUrl)
    End Sub

End Class
