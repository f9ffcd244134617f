Imports System.IO

''' <summary>
''' Opens the class on the printer stand-in, and reads what went to the printer from the trace.
''' </summary>
Public Module Impresora

    Public Const RECHAZADO As UInteger = 21UI

    ''' <summary>The class on the stand-in's port, with no document open.</summary>
    Public Function Abrir() As FenvalixComClass
        Dim fiscal As New FenvalixComClass()
        If fiscal.AbrirPuerto("COM1") <> 0 Then Throw New InvalidOperationException("COM1")
        fiscal.Reset()
        Return fiscal
    End Function

    ''' <summary>The messages sent while accion runs, without STX and ETX, one an item.</summary>
    Public Function Enviados(accion As Action) As String()
        Dim archivo = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("FENVALIX3FPI_TRACE", archivo)
        Try
            accion()
        Finally
            Environment.SetEnvironmentVariable("FENVALIX3FPI_TRACE", Nothing)
        End Try
        Dim lineas = File.ReadAllLines(archivo)
        File.Delete(archivo)
        Return lineas.Where(Function(l) l.StartsWith("> ")).
            Select(Function(l) l.Substring(7, l.Length - 12)).ToArray()
    End Function

    ''' <summary>Runs accion with an environment setting of the stand-in, then removes it.</summary>
    Public Sub ConAjuste(sNombre As String, sValor As String, accion As Action)
        Environment.SetEnvironmentVariable(sNombre, sValor)
        Try
            accion()
        Finally
            Environment.SetEnvironmentVariable(sNombre, Nothing)
        End Try
    End Sub

End Module
