Imports Xunit

Public Class DllTests

    <Fact>
    Public Sub GetVersion_UneLaVersionDeLaClaseConLaDeLaDll()
        Dim sVersion As String = ""
        ' GetVersion writes its text into the ByRef argument; the expected text joins the DLL's
        ' version with the class's own.
        Call New FenvalixComClass().GetVersion(sVersion)
        Assert.Equal("VMAXCOM.DLL v1.15.058 fenvalix3fpi stand-in 1.0", sVersion)
    End Sub

    <Theory>
    <InlineData("4.5", True)>
    <InlineData("v4.8", True)>
    <InlineData("9.9", False)>
    Public Sub VersionNetFrameWork_BuscaLaVersionInstalada(sVersion As String, esperado As Boolean)
        Assert.Equal(esperado, New FenvalixComClass().VersionNetFrameWork(sVersion))
    End Sub

    <Fact>
    Public Sub AbrirPuerto_DaCeroEnElPuertoDeLaImpresoraYElErrorDeLaDllEnOtro()
        Dim fiscal As New FenvalixComClass()
        Assert.Equal(0UI, fiscal.AbrirPuerto("COM1"))
        Assert.Equal(0UI, fiscal.CerrarPuerto())
        ' COM7 is not the printer's port, so the DLL's error &H2001 comes back. Once the port
        ' setting names 7, lowercase "com7" opens, so the case of the name does not matter.
        Assert.Equal(&H2001UI, fiscal.AbrirPuerto("COM7"))
        Impresora.ConAjuste("FENVALIX3FPI_PORT", "7", Sub() Assert.Equal(0UI, fiscal.AbrirPuerto("com7")))
    End Sub

    <Fact>
    Public Sub ComandosDeCodigoAltoYTextoConAcentos_LleganEnPaginaDeCodigos1252()
        Dim fiscal = Impresora.Abrir()
        Dim enviados = Impresora.Enviados(Sub()
                                              Assert.Equal(0UI, fiscal.SubtotalT("100"))
                                              Assert.Equal(0UI, fiscal.TextoNoFiscal("Señor Ñandú"))
                                          End Sub)
        ' The expected bytes follow Windows-1252: ñ becomes <xF1>, Ñ becomes <xD1> and ú becomes
        ' <xFA>.
        Assert.Equal({"<xC4>T000000000100", "VSe<xF1>or <xD1>and<xFA>"}, enviados)
    End Sub

    <Fact>
    Public Sub EnvioConElPuertoCerrado_DevuelveElErrorDeLaDll()
        Dim fiscal = Impresora.Abrir()
        fiscal.CerrarPuerto()
        ' After CerrarPuerto, both a line feed and a font change return &H2002.
        Assert.Equal(&H2002UI, fiscal.AvanzarLinea())
        Assert.Equal(&H2002UI, fiscal.ConfigurarFuente(1))
    End Sub

End Class
