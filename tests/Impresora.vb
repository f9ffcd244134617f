Imports System.IO

''' <summary>
''' Opens the class on the printer stand-in, and reads what went to the printer from the trace.
''' </summary>
Public Module Impresora

    Public Function Abrir() As FenvalixComClass
        Dim fiscal As New FenvalixComClass()
        Environment.SetEnvironmentVariable("FENVALIX3FPI_PORT", Nothing)
        If fiscal.AbrirPuerto("COM1") <> 0 Then Throw New InvalidOperationException("COM1")
        fiscal.Reset()
        Return fiscal
    End Function

    ''' <summary>The frames sent and received while accion runs, one a line.</summary>
    Public Function Trazar(accion As Action) As String()
        Dim archivo = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("FENVALIX3FPI_TRACE", archivo)
        Try
            accion()
        Finally
            Environment.SetEnvironmentVariable("FENVALIX3FPI_TRACE", Nothing)
        End Try
        Dim lineas = File.ReadAllLines(archivo)
        File.Delete(archivo)
        Return lineas
    End Function

End Module
