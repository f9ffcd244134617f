Imports System.Text
Imports Xunit

Public Class TextoNoFiscalTests

    <Fact>
    Public Sub ObtenerTextoNoFiscalEnriquecido_AnteponeEscYEstilos()
        Dim fiscal As New FenvalixComClass()
        ' Only the second and fourth arguments are True; the trailing arguments are all zeros.
        Dim texto = fiscal.ObtenerTextoNoFiscalEnriquecido("Hola", True, False, True, False, False, False, 0, "0", "0", 0)
        ' Expects escape, then character 0x14, before the unchanged text, with nothing appended.
        Assert.Equal(ChrW(&H1B) & ChrW(&H14) & "Hola", texto)
    End Sub

End Class
