Imports Xunit

Public Class EstadoTests

    <Fact>
    Public Sub ObtenerEstado_MuestraElDocumentoAbiertoEnElEstadoFiscal()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0UI, fiscal.ObtenerEstado())
        ' With nothing open the fiscal status is "0"; opening a non-fiscal document turns it into
        ' "2".
        Assert.Equal("0", fiscal.RetornoObtenerEstado.sStatusFiscal)
        Assert.Equal("40404040404040", fiscal.RetornoObtenerEstado.sStatus)
        fiscal.AbrirDNF()
        fiscal.ObtenerEstado()
        Assert.Equal("2", fiscal.RetornoObtenerEstado.sStatusFiscal)
        ' The printer status reads "00" while the non-fiscal document is open.
        Assert.Equal(0UI, fiscal.ObtenerEstadoImpresora())
        Assert.Equal("00", fiscal.RetornoStatusImpresora.sStatus)
    End Sub

    <Fact>
    Public Sub ComandoRechazado_DevuelveSuCodigoYObtenerUltimoCodigoRespuestaLoMuestra()
        Dim fiscal = Impresora.Abrir()
        ' PagoCF without an open document is rejected with 21. ObtenerUltimoCodigoRespuesta itself
        ' succeeds with 0 while reporting that 21, and the next accepted command resets the stored
        ' code to 0.
        Assert.Equal(CUShort(RECHAZADO), fiscal.PagoCF("100", "Efectivo", 1))
        Assert.Equal(0UI, fiscal.ObtenerUltimoCodigoRespuesta())
        Assert.Equal(RECHAZADO, fiscal.RetornoUltimoCodigoRespuesta.uiCodeResp)
        fiscal.AvanzarLinea()
        fiscal.ObtenerUltimoCodigoRespuesta()
        Assert.Equal(0UI, fiscal.RetornoUltimoCodigoRespuesta.uiCodeResp)
    End Sub

    <Fact>
    Public Sub Firmware_VersionYCaracteristicas()
        Dim fiscal = Impresora.Abrir()
        ' The text version and the numeric pair are separate fields: "V1.00" here, against 1 and
        ' 5.
        Assert.Equal(0UI, fiscal.ObtenerVersionFirmware())
        Assert.Equal("V1.00", fiscal.RetornoVersionFirmware.sVersionFw)
        Assert.Equal(0UI, fiscal.ObtenerCaracteristicasFirmware())
        With fiscal.RetornoObtenerCaracteristicasFirmware
            Assert.Equal("FENVALIX-300FP", .sModelo)
            Assert.Equal(1US, .usVersionFwH)
            Assert.Equal(5US, .usVersionFwL)
            Assert.Equal(40US, .usIdMecanismo)
            Assert.Equal("990", .sCapacidadRestanteMa)
        End With
    End Sub

    <Fact>
    Public Sub ObtenerDatosSerializacion_EntregaLosCincoSeriales()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0UI, fiscal.ObtenerDatosSerializacion())
        With fiscal.RetornoObtenerDatosSerializacion
            ' The five serials come back in this order: fiscal, printer, kit, MA and MF.
            Assert.Equal({"ZZA0000001", "PRN0000001", "KIT0000001", "MAQ0000001", "MF00000001"},
                         {.sSerialFiscal, .sSerialPrinter, .sSerialKit, .sSerialMa, .sSerialMf})
        End With
    End Sub

    <Fact>
    Public Sub Reset_DejaCaerElDocumentoAbierto()
        Dim fiscal = Impresora.Abrir()
        fiscal.AbrirCF2("Cliente", "V1", "1", "", "", "", "")
        ' Reset drops the started invoice, so the fiscal status goes back to "0".
        Assert.Equal(0UI, fiscal.Reset())
        fiscal.ObtenerEstado()
        Assert.Equal("0", fiscal.RetornoObtenerEstado.sStatusFiscal)
    End Sub

    <Fact>
    Public Sub AvanzarLineaYCajones_EnvianSusTramas()
        Dim fiscal = Impresora.Abrir()
        Dim enviados = Impresora.Enviados(Sub()
                                              Assert.Equal(0UI, fiscal.AvanzarLinea())
                                              Assert.Equal(0UI, fiscal.AbrirCajonDinero(1))
                                              Assert.Equal(0UI, fiscal.AbrirGavetaDinero())
                                          End Sub)
        ' The line feed sends "U", drawer 1 sends "]1", and AbrirGavetaDinero sends "V0".
        Assert.Equal({"U", "]1", "V0"}, enviados)
    End Sub

End Class
