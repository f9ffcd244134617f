Imports Xunit

Public Class PuertoTests

    ''' <summary>
    ''' Names without COM give &amp;H1002; "COM" with no number gives &amp;HFFFF.
    ''' </summary>
    <Theory>
    <InlineData("", &H1002UI)>
    <InlineData("XYZ", &H1002UI)>
    <InlineData("COM", &HFFFFUI)>
    Public Sub AbrirPuerto_RechazaNombresInvalidosAntesDeLlamarALaDll(sPort As String, esperado As UInteger)
        Dim fiscal As New FenvalixComClass()
        Assert.Equal(esperado, fiscal.AbrirPuerto(sPort))
    End Sub

End Class
