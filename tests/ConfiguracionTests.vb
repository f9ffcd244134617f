Imports Xunit

''' <summary>
''' Each test opens its own connection through Impresora.Abrir, which resets the printer, so no test
''' relies on lines or settings left by another.
''' </summary>
Public Class ConfiguracionTests

    <Fact>
    Public Sub LineasDeEncabezadoYCola_SeLeenConSuTextoYSeGuardanAparte()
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
        ' Setting a line to an empty string clears it, so the later read returns "" rather than
        ' "Linea tres".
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
            ' The RIF is compared after Trim, so padding around it in the reply does not fail the
            ' test.
            Assert.Equal("J123456789", .sRif.Trim())
            Assert.Equal(1UI, .uiID)
            Assert.Equal(50UI, .uiEspacio)
            Assert.Equal("8GB", .sTamaño)
        End With
    End Sub

End Class

Public Class AjustesTests

    <Fact>
    Public Sub FechaHora_LaConfiguradaVuelveEnObtenerFechaHora()
        Dim fiscal = Impresora.Abrir()
        ' Date and time go in as digit strings and come back unchanged from ObtenerFechaHora.
        Assert.Equal(0UI, fiscal.ConfigurarFechaHora("15122026", "1430"))
        Assert.Equal(0UI, fiscal.ObtenerFechaHora())
        Assert.Equal("15122026", fiscal.RetornoObtenerFechaHora.sFecha)
        Assert.Equal("1430", fiscal.RetornoObtenerFechaHora.sHora)
    End Sub

    <Fact>
    Public Sub ObtenerAnchoCarro_DaElAncho()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0UI, fiscal.ObtenerAnchoCarro())
        Assert.Equal(40UI, fiscal.RetornoObtenerAnchoCarro.uiCW)
    End Sub

    <Fact>
    Public Sub DatosFiscalizacion_SeLeenYNoSeConfiguran()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0UI, fiscal.ObtenerDatosFiscalizacion())
        With fiscal.RetornoObtenerDatosFiscalizacion
            Assert.Equal("J123456789", .sRifContribuyente)
            Assert.Equal({1600US, 800US, 3100US}, {.usTasa1, .usTasa2, .usTasa3})
        End With
        ' Both setters for these values answer &HFFFE. ObtenerFuente gives the same code below,
        ' for a value that can only be set.
        Assert.Equal(&HFFFEUI, fiscal.ConfigurarDatosFiscalizacion("A", "B", "J1", 1, 2, 3))
        Assert.Equal(&HFFFEUI, fiscal.ConfigurarRif("J1"))
    End Sub

    <Fact>
    Public Sub Fuente_SeConfiguraYNoSeLee()
        Dim fiscal = Impresora.Abrir()
        ' While tracing is on, ConfigurarFuente(2) is expected to send the single message ":200".
        Assert.Equal({":200"}, Impresora.Enviados(Sub() Assert.Equal(0UI, fiscal.ConfigurarFuente(2))))
        Assert.Equal(&HFFFEUI, fiscal.ObtenerFuente())
    End Sub

    <Fact>
    Public Sub TasaDivisa_LaEstablecidaVuelve()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0US, fiscal.EstablecerTasaDivisa("3650"))
        Assert.Equal(0UI, fiscal.ObtenerTasaDivisa())
        ' The rate is passed with two implied decimals, so "3650" reads back as 36.5.
        Assert.Equal(36.5, fiscal.RetornoObtenerTasaDivisa.llTasaDivisa)
    End Sub

    <Fact>
    Public Sub ObtenerInfoVcom_DaModeloVersionTerminalYMac()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0US, fiscal.ObtenerInfoVcom())
        With fiscal.RetornoObtenerInfoVcom
            Assert.Equal({"VCOM-E", "2.10.5", "T0000001", "00:11:22:33:44:55"}, {.sModelo, .sVersion, .sTerminalId, .sMacAddr})
        End With
    End Sub

    <Fact>
    Public Sub Red_LaEstablecidaVuelveYQuedaConectada()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0US, fiscal.EstablecerRedInalambrica("Oficina", "secreta"))
        Assert.Equal(0US, fiscal.ObtenerInfoRed())
        Assert.Equal("Oficina", fiscal.RetornoObtenerInfoRed.sSsid)
        ' Whatever network is set, the read reports address 127.0.0.1. The list of networks
        ' arrives as one semicolon-separated string.
        Assert.Equal("127.0.0.1", fiscal.RetornoObtenerInfoRed.sIpAddress)
        Assert.Equal(0US, fiscal.ObtenerEstadoConexion())
        Assert.Equal("CONNECTED", fiscal.RetornoObtenerEstadoConexion.sEstado)
        Assert.Equal(0US, fiscal.ObtenerListaRedes())
        Assert.Equal("OFICINA;ALMACEN", fiscal.RetornoObtenerListaRedes.sListaRedes)
    End Sub

    ''' <summary>
    ''' The signal strength is fed in through a printer setting, and ObtenerInfoRed turns it into a
    ''' band name. The values 30 and 29 sit on either side of the edge between "Not Good" and "Bad".
    ''' </summary>
    <Theory>
    <InlineData("96", "Excelent")>
    <InlineData("55", "Very Good")>
    <InlineData("49", "Good")>
    <InlineData("30", "Not Good")>
    <InlineData("29", "Bad")>
    Public Sub ObtenerInfoRed_DaLaBandaDeLaSenal(sSenal As String, sBanda As String)
        Dim fiscal = Impresora.Abrir()
        fiscal.EstablecerRedInalambrica("Oficina", "secreta")
        Impresora.ConAjuste("FENVALIX3FPI_SIGNAL", sSenal, Sub() Assert.Equal(0US, fiscal.ObtenerInfoRed()))
        Assert.Equal(sBanda, fiscal.RetornoObtenerInfoRed.sSignalQty)
    End Sub

    ''' <summary>
    ''' With the setting at "1", the URL goes out whole after a single &lt;FS&gt;. With "3" it is
    ''' split into host, path and port, each after its own &lt;FS&gt;. Either way ObtenerUrl
    ''' reassembles the same URL.
    ''' </summary>
    <Theory>
    <InlineData("1", "<xB7><FS>http://localhost:8080/api")>
    <InlineData("3", "<xB7><FS>http://localhost<FS>/api<FS>8080")>
    Public Sub Url_VuelveIgualEnLaFormaDelModelo(sCodigo As String, sTrama As String)
        Dim fiscal = Impresora.Abrir()
        Impresora.ConAjuste("FENVALIX3FPI_VCOM", sCodigo,
            Sub()
                Dim enviados = Impresora.Enviados(Sub() Assert.Equal(0US, fiscal.EstablecerUrl("http://localhost:8080/api")))
                Assert.Equal(sTrama, enviados.Last())
                Assert.Equal(0US, fiscal.ObtenerUrl())
            End Sub)
        ' RetornoObtenerUrl keeps the value read inside ConAjuste even after the setting has been
        ' removed.
        Assert.Equal("http://localhost:8080/api", fiscal.RetornoObtenerUrl.sUrl)
    End Sub

    <Fact>
    Public Sub EstablecerUrl_SinRutaNoEnviaNada()
        Dim fiscal = Impresora.Abrir()
        ' A URL with no path returns &HFFFF, and only the "<xB0>" message is sent; no "<xB7>"
        ' message carrying the URL follows.
        Dim enviados = Impresora.Enviados(Sub() Assert.Equal(&HFFFFUS, fiscal.EstablecerUrl("http://localhost:8080")))
        Assert.Equal({"<xB0>"}, enviados)
    End Sub

    <Fact>
    Public Sub EstablecerClave_Acepta()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal({"<xB8><FS>1234"}, Impresora.Enviados(Sub() Assert.Equal(0US, fiscal.EstablecerClave("1234"))))
    End Sub

    <Fact>
    Public Sub ActualizarFw_AceptaUnNombreYRechazaElVacio()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0US, fiscal.ActualizarFw("fw.bin"))
        ' An empty file name is rejected with code 21, narrowed to UShort like the 0US literal
        ' above.
        Assert.Equal(CUShort(RECHAZADO), fiscal.ActualizarFw(""))
    End Sub

End Class
