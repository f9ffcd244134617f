Imports Xunit

Public Class DocumentoTests

    ''' <summary>The class with an invoice open for a customer.</summary>
    Private Shared Function ConFactura() As FenvalixComClass
        Dim fiscal = Impresora.Abrir()
        Assert.Equal(0UI, fiscal.AbrirCF2("Cliente", "V123", "1", "", "", "", ""))
        Return fiscal
    End Function

    Private Shared Function SubtotalDe(fiscal As FenvalixComClass) As Double
        Assert.Equal(0UI, fiscal.Subtotal())
        Return fiscal.RetornoSubtotal.llSubtotal
    End Function

    ''' <summary>
    ''' AbrirCF first sends "!". For the first model it then sends one opening message with the
    ''' customer fields after &lt;FS&gt;. For OTRO-100 it sends "L&amp;" plus the type, then each
    ''' field as a "V" line, ending with a dashed rule.
    ''' </summary>
    <Theory>
    <InlineData("FENVALIX-300FP", "1", "L&1<FS>Cliente<FS>V123")>
    <InlineData("FENVALIX-300FP", "2", "L&2<FS>Cliente<FS>V123<FS>01122026<FS>00000012<FS>ZZA0000009")>
    <InlineData("OTRO-100", "1", "L&1|VRazon Social: Cliente|VCI/Rif: V123|V----------------------------------------")>
    <InlineData("OTRO-100", "2", "L&2|VRazon Social: Cliente|VCI/Rif: V123|VDatos del Documento Original:|VNumero: 00000012|VFecha: 01122026|VSerial Fiscal: ZZA0000009|V----------------------------------------")>
    Public Sub AbrirCF_ModeloListadoEnviaLosDatosEnLaAperturaYOtroEnLineas(sModelo As String, sTipo As String, sTramas As String)
        Dim fiscal = Impresora.Abrir()
        Dim enviados As String() = Nothing
        Impresora.ConAjuste("FENVALIX3FPI_MODEL", sModelo,
            Sub() enviados = Impresora.Enviados(Sub() Assert.Equal(0UI, fiscal.AbrirCF("Cliente", "V123", sTipo, "00000012", "ZZA0000009", "01122026", "1200"))))
        ' For a credit note ("2") the arguments arrive as number, serial and date, but the first
        ' model's opening message sends date, number and serial.
        Assert.Equal(("!|" & sTramas).Split("|"c), enviados)
        fiscal.ObtenerContadores()
        ' The number returned on opening is the counter that matches the type: the last credit
        ' note for "2", otherwise the last invoice.
        Dim numero = If(sTipo = "2", fiscal.RetornoContadores.uiUltNCAbierta, fiscal.RetornoContadores.uiUltFacturaAbierta)
        Assert.Equal(numero, fiscal.RetornoAbrirFactura.uiNumeroFactura)
    End Sub

    <Fact>
    Public Sub AbrirCF2_AbreSinPreguntarElModelo()
        Dim fiscal = Impresora.Abrir()
        Dim enviados = Impresora.Enviados(Sub() Assert.Equal(0UI, fiscal.AbrirCF2("Cliente", "V123", "1", "", "", "", "")))
        Assert.Equal({"L&1", "VRazon Social: Cliente", "VCI/Rif: V123"}, enviados)
        ' The first invoice is still open, so a second AbrirCF2 is rejected right after "L&1" and
        ' no customer lines go out. AbrirCF on OTRO-100 is rejected in the same way.
        Assert.Equal({"L&1"}, Impresora.Enviados(Sub() Assert.Equal(RECHAZADO, fiscal.AbrirCF2("Otro", "V9", "1", "", "", "", ""))))
        Impresora.ConAjuste("FENVALIX3FPI_MODEL", "OTRO-100",
            Sub() Assert.Equal(RECHAZADO, fiscal.AbrirCF("Otro", "V9", "1", "", "", "", "")))
    End Sub

    ''' <summary>
    ''' Quantity has three implied decimals and price has two, and the amount starts at index 22,
    ''' after a 20-character text. Example: "2000" x "150" is 2.000 x 1.50 = 3.00, sent as
    ''' 0000000300 with the text "2.000x1.50". Amounts over ten digits switch N to H and use twelve
    ''' digits.
    ''' </summary>
    <Theory>
    <InlineData(False, "1000", "150", "N1Pan                 00000001501")>
    <InlineData(False, "2000", "150", "N12.000x1.50          00000003001")>
    <InlineData(False, "1000", "10000000000", "H1Pan                 0100000000001")>
    <InlineData(False, "2000", "5000000000", "H12.000x50000000.00   0100000000001")>
    <InlineData(True, "1000", "150", "N1Pan                 00000001501")>
    <InlineData(True, "2500", "150", "N12.500 KG x1.50      00000003751")>
    <InlineData(True, "1000", "10000000000", "H1Pan                 0100000000001")>
    <InlineData(True, "2000", "5000000000", "H12.000 KG x50000000.00100000000001")>
    Public Sub ItemEItem2_EnvianElMontoCalculadoYElSubtotalCrece(bItem2 As Boolean, sCantidad As String, sPrecio As String, sTrama As String)
        Dim fiscal = ConFactura()
        Dim antes = SubtotalDe(fiscal)
        Dim enviados = Impresora.Enviados(
            Sub()
                If bItem2 Then
                    ' Item2 adds the unit to the text, as in "2.500 KG x1.50". In the last row the
                    ' 21-character text is cut to 20, so the amount still begins at index 22.
                    Assert.Equal(0UI, fiscal.Item2("Pan", sCantidad, sPrecio, "1", "1", "KG"))
                Else
                    Assert.Equal(0UI, fiscal.Item("Pan", sCantidad, sPrecio, "1", "1"))
                End If
            End Sub)
        Assert.Equal(sTrama, enviados.Last())
        ' The slice from index 22 drops the trailing character and keeps the amount, and the
        ' subtotal must grow by exactly that amount: 300 in the second row.
        Assert.Equal(CDbl(sTrama.Substring(22, sTrama.Length - 23)), SubtotalDe(fiscal) - antes)
    End Sub

    ''' <summary>
    ''' Both methods first send the description as a "V" line, then a message with comma decimals
    ''' and "Bs". "Desc" is only padding in the expected text, so the slice from index 22 reaches
    ''' the amount, and it is removed before comparing. Rounding example: 2.500 x 0.01 = 0.025 is
    ''' sent as 3.
    ''' </summary>
    <Theory>
    <InlineData(False, "1500", "40", "[1Desc1,500xBs0,40        00000000601")>
    <InlineData(True, "1500", "40", "R1Desc1,500xBs0,40        00000000601")>
    <InlineData(False, "2500", "1", "[1Desc2,500xBs0,01        00000000031")>
    <InlineData(True, "2500", "1", "R1Desc2,500xBs0,01        00000000031")>
    <InlineData(False, "1000", "10000000000", "`1Desc1,000xBs100000000,000100000000001")>
    <InlineData(True, "1000", "10000000000", "I1Desc1,000xBs100000000,000100000000001")>
    Public Sub ItemDescEItemDev_EnvianSuTramaYElSubtotalBaja(bDevolucion As Boolean, sCantidad As String, sPrecio As String, sTrama As String)
        Dim fiscal = ConFactura()
        ' A sale of 200000000.00 comes first, so the subtotal stays above the largest deduction
        ' being tested.
        fiscal.Item("Pan", "1000", "20000000000", "1", "1")
        Dim antes = SubtotalDe(fiscal)
        Dim enviados = Impresora.Enviados(
            Sub()
                If bDevolucion Then
                    Assert.Equal(0UI, fiscal.ItemDev("Articulo", sCantidad, sPrecio, "1", "1"))
                Else
                    Assert.Equal(0UI, fiscal.ItemDesc("Articulo", sCantidad, sPrecio, "1", "1"))
                End If
            End Sub)
        Assert.Equal({"VArticulo", sTrama.Replace("Desc", "")}, enviados)
        Assert.Equal(-CDbl(sTrama.Substring(22, sTrama.Length - 23)), SubtotalDe(fiscal) - antes)
    End Sub

    <Fact>
    Public Sub Subtotales_DanLosTotalesDeLoVendido()
        Dim fiscal = ConFactura()
        fiscal.Item("Pan", "2000", "150", "1", "1")
        fiscal.Item("Queso", "1000", "1000", "0", "1")
        Assert.Equal(1300.0, SubtotalDe(fiscal))
        Assert.Equal(1300UI, fiscal.RetornoSubtotal.uiSubtotal)
        ' SubtotalT_sinRetorno takes an amount already padded to fourteen digits and leaves
        ' RetornoSubtotal at 1300.
        Assert.Equal(0UI, fiscal.SubtotalT_sinRetorno("00000000001300"))
        Assert.Equal(1300.0, fiscal.RetornoSubtotal.llSubtotal)
        Assert.Equal(0UI, fiscal.SubtotalT("1300"))
        With fiscal.RetornoSubtotalT
            ' Queso on rate "0" gives E = 1000, and Pan on "1" gives G = 300. Then 300 x 16% = 48
            ' and 1300 x 3% = 39, and the 48 is not part of the 1300 subtotal.
            Assert.Equal({1300.0, 1000.0, 300.0, 48.0, 0.0, 39.0}, {.llSubtotal, .llTotVenta_E, .llTotVenta_G, .llTotAlicuotaG, .llTotVenta_R, .llTotIGTF})
            Assert.Equal(2UI, .uiCantidadItems)
        End With
    End Sub

    <Theory>
    <InlineData("1300", "<xC4>T000000001300")>
    <InlineData("1234567890123", "<xC4>T01234567890123")>
    Public Sub SubtotalT_EnviaDoceOCatorceDigitos(sMonto As String, sTrama As String)
        Dim fiscal = ConFactura()
        Assert.Equal({sTrama}, Impresora.Enviados(Sub() Assert.Equal(0UI, fiscal.SubtotalT(sMonto))))
    End Sub

    <Fact>
    Public Sub DescuentoYRecargo_CambianElSubtotalEnSusMontos()
        Dim fiscal = ConFactura()
        fiscal.Item("Pan", "1000", "1000", "1", "1")
        ' The 10.00 item is cut by 100 to 900, and the surcharge then adds 75, giving 975.
        Assert.Equal(0UI, fiscal.DescuentoCF("Descuento", "0", "0100", "0", "0"))
        Assert.Equal(900.0, SubtotalDe(fiscal))
        Assert.Equal(0UI, fiscal.RecargoCF("Recargo", "0", "50", "0", "0", "25"))
        Assert.Equal(975.0, SubtotalDe(fiscal))
    End Sub

    <Theory>
    <InlineData("1300", "P1Efectivo            000000001300")>
    <InlineData("1234567890123", "a1Efectivo            01234567890123")>
    Public Sub PagoCF_EnviaDoceOCatorceDigitos(sMonto As String, sTrama As String)
        Dim fiscal = ConFactura()
        Assert.Equal({sTrama}, Impresora.Enviados(Sub() Assert.Equal(0US, fiscal.PagoCF(sMonto, "Efectivo", 1))))
    End Sub

    <Fact>
    Public Sub Pagos_SeAceptanConDocumentoYSeRechazanSinEl()
        Dim fiscal = ConFactura()
        Assert.Equal(0US, fiscal.PagoCF("100", "Efectivo", 1))
        Assert.Equal(0US, fiscal.PagoDivisaCF("100", "Dolares", 2))
        ' After Cancelar no document is open, so the currency payment is rejected with code 21.
        fiscal.Cancelar()
        Assert.Equal(CUShort(RECHAZADO), fiscal.PagoDivisaCF("100", "Dolares", 2))
    End Sub

    <Fact>
    Public Sub Cancelar_LosContadoresMuestranElNumeroCancelado()
        Dim fiscal = ConFactura()
        Dim numero = fiscal.RetornoAbrirFactura.uiNumeroFactura
        Assert.Equal(0UI, fiscal.Cancelar())
        Assert.Equal(0US, fiscal.ObtenerContadores())
        Assert.Equal(numero, fiscal.RetornoContadores.uiUltFacturaAnulada)
    End Sub

    <Fact>
    Public Sub CerrarYCerrar2_LlevanElDocumentoALosTotalesDelDia()
        Dim fiscal = Impresora.Abrir()
        ' ReporteZ first empties the day's totals, so afterwards they hold only these two
        ' invoices: 300 on G from Pan and 1000 on E from Queso.
        fiscal.ReporteZ()
        fiscal.AbrirCF2("Cliente", "V123", "1", "", "", "", "")
        fiscal.Item("Pan", "1000", "300", "1", "1")
        Assert.Equal(0UI, fiscal.Cerrar())
        fiscal.AbrirCF2("Cliente", "V123", "1", "", "", "", "")
        fiscal.Item("Queso", "1000", "1000", "0", "1")
        Dim enviados = Impresora.Enviados(Sub() Assert.Equal(0UI, fiscal.Cerrar2("Uno", "", "Tres", "")))
        ' Cerrar2 sends all four texts after <FS>, keeping the empty ones as empty fields.
        Assert.Equal({"M<FS>Uno<FS><FS>Tres<FS>"}, enviados)
        fiscal.ObtenerReporteMf("")
        Assert.Equal({1000UI, 300UI}, {fiscal.RetornoMF.uiTotVenta_E, fiscal.RetornoMF.uiTotVenta_G})
        ' With no document open, Cerrar is rejected with code 21.
        Assert.Equal(CUInt(RECHAZADO), fiscal.Cerrar())
    End Sub

    <Fact>
    Public Sub ReimprimirDocumento_EmitidoSiNuncaEmitidoNo()
        Dim fiscal = ConFactura()
        Dim numero = fiscal.RetornoAbrirFactura.uiNumeroFactura
        fiscal.Cerrar()
        Assert.Equal(0UI, fiscal.ReimprimirDocumento("I", numero.ToString()))
        Assert.Equal(RECHAZADO, fiscal.ReimprimirDocumento("I", (numero + 1000UI).ToString()))
    End Sub

    <Fact>
    Public Sub DocumentoNoFiscal_EnviaLasLineasConSusEstilos()
        Dim fiscal = Impresora.Abrir()
        Dim enviados = Impresora.Enviados(
            Sub()
                Assert.Equal(0UI, fiscal.AbrirDNF())
                Assert.Equal(0UI, fiscal.TextoNoFiscal("Hola"))
                Assert.Equal(0UI, fiscal.TextoNoFiscalEnriquecido("Negrita", True, False, False, True, False, False, 0, "0", "0", 0))
                Assert.Equal(0UI, fiscal.TextoNoFiscalEnriquecido("Plano", False, False, False, False, False, False, 0, "0", "0", 0))
                Assert.Equal(0UI, fiscal.CerrarDNF())
            End Sub)
        ' Opening and closing send "S" and "T", and each text line starts with "V".
        ' TextoNoFiscalEnriquecido puts <ESC> before the text, adding "$" for the flags set in the
        ' first call and nothing when all flags are off.
        Assert.Equal({"S", "VHola", "V<ESC>$Negrita", "V<ESC>Plano", "T"}, enviados)
    End Sub

End Class
