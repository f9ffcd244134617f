Imports Xunit

Public Class ReporteTests

    ''' <summary>A fresh day with one invoice closed: 2 x 1.50 on G and 1 x 10.00 on E.</summary>
    Private Shared Function VentaDelDia() As FenvalixComClass
        Dim fiscal = Impresora.Abrir()
        ' The Z clears earlier sales first, so the day totals are exactly 300 on G and 1000 on E,
        ' paid with 1300.
        Assert.Equal(0UI, fiscal.ReporteZ())
        fiscal.AbrirCF2("Cliente", "V123", "1", "", "", "", "")
        fiscal.Item("Pan", "2000", "150", "1", "1")
        fiscal.Item("Queso", "1000", "1000", "0", "1")
        fiscal.PagoCF("1300", "Efectivo", 1)
        Assert.Equal(0UI, fiscal.Cerrar())
        Return fiscal
    End Function

    Private Shared Function UltimoZ(fiscal As FenvalixComClass) As UInteger
        Assert.Equal(0US, fiscal.ObtenerReporteMf(""))
        Return fiscal.RetornoMF.uiUltNumZ
    End Function

    <Fact>
    Public Sub ReportesXYZ_ZCierraElDiaYSuNumeroCrece()
        Dim fiscal = VentaDelDia()
        Assert.Equal(0UI, fiscal.ReporteX())
        ' UltimoZ reads through ObtenerReporteMf, which also fills the totals checked at the end.
        Dim z = UltimoZ(fiscal)
        fiscal.AbrirDNF()
        ' A Z is refused while a non-fiscal document is open, and accepted once that document is
        ' closed.
        Assert.Equal(RECHAZADO, fiscal.ReporteZ())
        fiscal.CerrarDNF()
        Assert.Equal(0UI, fiscal.ReporteZ())
        Assert.Equal(z + 1UI, UltimoZ(fiscal))
        ' These totals come from the read inside UltimoZ just above, taken after the Z, so both
        ' are 0.
        Assert.Equal({0UI, 0UI}, {fiscal.RetornoMF.uiTotVenta_E, fiscal.RetornoMF.uiTotVenta_G})
    End Sub

    <Fact>
    Public Sub ReportesDeMemoriaFiscalImpresos_SoloParaRangosQueExisten()
        Dim fiscal = VentaDelDia()
        Dim z = UltimoZ(fiscal)
        ' Z ranges must end at an existing Z: 1..z prints, while 1..z+1 is rejected. Dates are
        ' accepted with "/" or "-", but a start after the end is rejected.
        Assert.Equal(0UI, fiscal.ReporteMfNumZ("1", z.ToString()))
        Assert.Equal(RECHAZADO, fiscal.ReporteMfNumZ("1", (z + 1UI).ToString()))
        Assert.Equal(0UI, fiscal.ReporteMfFecha("01/12/2026", "15-12-2026"))
        Assert.Equal(RECHAZADO, fiscal.ReporteMfFecha("15/12/2026", "01/12/2026"))
    End Sub

    <Fact>
    Public Sub DatosDeMemoriaFiscal_DanLosTotalesDelDiaYLosDeEseZ()
        Dim fiscal = VentaDelDia()
        Assert.Equal(0US, fiscal.ObtenerReporteMf(""))
        Assert.Equal({1000UI, 300UI, 1UI}, {fiscal.RetornoMF.uiTotVenta_E, fiscal.RetornoMF.uiTotVenta_G, fiscal.RetornoMF.uiTotalFacturasDiarias})
        Assert.Equal("ZZA0000001", fiscal.RetornoMF.sSerial)
        ' RetornoMF carries the IGTF rate as 300, while RetornoMF2 carries it as 3.0.
        Assert.Equal(300.0, fiscal.RetornoMF.llTasaIGTF)
        Assert.Equal(0US, fiscal.ObtenerReporteMt())
        ' RetornoMF2 holds amounts with decimals: 10.00 on E, 3.00 on G, and an IVA of 0.48, which
        ' is 16% of 3.00.
        Assert.Equal({10.0, 3.0, 0.48}, {fiscal.RetornoMF2.llBiVenta_E, fiscal.RetornoMF2.llBiVenta_G, fiscal.RetornoMF2.llIvaVenta_G})
        Assert.Equal(1UI, fiscal.RetornoMF2.uiTotalFacturasDiarias)

        fiscal.ReporteZ()
        ' RetornoMF still holds the read from before the Z, so its last Z number plus one is the
        ' number of the Z just run.
        Dim z = fiscal.RetornoMF.uiUltNumZ + 1UI
        Assert.Equal(0US, fiscal.ObtenerReporteMf(z.ToString()))
        Assert.Equal({z, 1000UI, 300UI}, {fiscal.RetornoMF.uiUltNumZ, fiscal.RetornoMF.uiTotVenta_E, fiscal.RetornoMF.uiTotVenta_G})
        ' That Z returns the closed day's totals; the next number does not exist yet and is
        ' rejected.
        Assert.Equal(CUShort(RECHAZADO), fiscal.ObtenerReporteMf((z + 1UI).ToString()))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ObtenerReporteMf2_LeeElDiaConY6YUnZConY8(bDeUnZ As Boolean)
        Dim fiscal = VentaDelDia()
        Dim sNumZ = ""
        If bDeUnZ Then
            fiscal.ReporteZ()
            sNumZ = UltimoZ(fiscal).ToString()
        End If
        ' An empty number reads the open day and a Z number reads that Z; both give the same
        ' totals because the Z closed this same sale.
        Assert.Equal(0US, fiscal.ObtenerReporteMf2(sNumZ))
        With fiscal.RetornoMF2
            Assert.Equal({10.0, 3.0, 0.48, 16.0, 3.0}, {.llBiVenta_E, .llBiVenta_G, .llIvaVenta_G, .llAlicuota_G, .llTasaIGTF})
            Assert.Equal({1UI}, {.uiTotalFacturasDiarias})
            Assert.Equal("ZZA0000001", .sSerial)
        End With
    End Sub

    <Fact>
    Public Sub ObtenerReporteInformativo_DaRifTasasYSerial()
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0UI, fiscal.ObtenerReporteInformativo())
        With fiscal.RetornoMI
            Assert.Equal({"J123456789", "Bs.", "ZZA0000001", "300"}, {.sRif, .sAbreviacionMoneda, .sSerial, .sTasaIGTF})
            ' The first two rates come here as 800 and 1600, the reverse of usTasa1 and usTasa2
            ' from ObtenerDatosFiscalizacion.
            Assert.Equal({800UI, 1600UI, 3100UI}, {.sTasa_1, .sTasa_2, .sTasa_3})
        End With
    End Sub

    <Fact>
    Public Sub ObtenerContadores_DaLaUltimaFacturaYLaUltimaNotaDeCredito()
        Dim fiscal = VentaDelDia()
        Dim factura = fiscal.RetornoAbrirFactura.uiNumeroFactura
        ' A credit note is opened after the invoice, so the counters then show both last numbers.
        fiscal.AbrirCF2("Cliente", "V123", "2", "1", "ZZA0000001", "01122026", "")
        Dim nota = fiscal.RetornoAbrirFactura.uiNumeroFactura
        Assert.Equal(0US, fiscal.ObtenerContadores())
        Assert.Equal({factura, nota}, {fiscal.RetornoContadores.uiUltFacturaAbierta, fiscal.RetornoContadores.uiUltNCAbierta})
    End Sub

End Class
