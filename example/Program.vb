Imports GartaRio

' A point-of-sale program's sale, from opening the port to the X report. The port comes from the
' command line (default COM1). Each step prints its return code and the result it read.
Module Program

    ''' <summary>
    ''' Prints one aligned row per step: the name left-aligned in 28 columns, then the return code
    ''' right-aligned in 5.
    ''' </summary>
    Sub Paso(sNombre As String, lResult As UInt32, Optional sResultado As String = "")
        Console.WriteLine("{0,-28} {1,5}  {2}", sNombre, lResult, sResultado)
    End Sub

    ''' <summary>
    ''' Main returns 1 only when the port fails to open. Later return codes are printed but never
    ''' checked, so the sale goes on after a failed step and Main still returns 0.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim fiscal As New FenvalixComClass()
        Dim sPuerto As String = If(args.Length > 0, args(0), "COM1")
        Dim lResult As UInt32

        lResult = fiscal.AbrirPuerto(sPuerto)
        Paso("AbrirPuerto " & sPuerto, lResult)
        If lResult <> 0 Then
            Console.WriteLine("No printer answers on {0}: error &H{1:X}.", sPuerto, lResult)
            Return 1
        End If

        lResult = fiscal.ObtenerEstado()
        ' The Retorno structures are read straight after their call, so each row shows what that
        ' call stored.
        Paso("ObtenerEstado", lResult, "status " & fiscal.RetornoObtenerEstado.sStatus & ", fiscal " & fiscal.RetornoObtenerEstado.sStatusFiscal)

        Paso("ConfigurarLineasEncabezado", fiscal.ConfigurarLineasEncabezado(1, "GARTARIO C.A."))
        lResult = fiscal.ObtenerLineasEncabezado(1)
        Paso("ObtenerLineasEncabezado", lResult, "line 1: " & fiscal.RetornoObtenerLineasEncabezado.sLinea)

        ' Type "1" leaves the original-document fields empty. sTipo must be numeric text, because
        ' AbrirCF compares it with a number.
        lResult = fiscal.AbrirCF("Cliente de Ejemplo", "V12345678", "1", "", "", "", "")
        Paso("AbrirCF", lResult, "invoice " & fiscal.RetornoAbrirFactura.uiNumeroFactura & ", last cancelled " & fiscal.RetornoAbrirFactura.uiUltNumeroCancelado)

        ' Quantity has three implied decimals and price two, so "2000" and "150" mean 2 x 1.50, a
        ' total of 300.
        Paso("Item", fiscal.Item("Pan", "2000", "150", "1", "1"), "2 x 1.50 on G")
        Paso("Item", fiscal.Item("Queso", "1000", "1000", "0", "1"), "1 x 10.00 on E")

        lResult = fiscal.Subtotal()
        ' The amount is divided by 100 for display, so 1300 prints as 13.00.
        Paso("Subtotal", lResult, "subtotal " & (fiscal.RetornoSubtotal.llSubtotal / 100).ToString("F2"))

        ' The payment "1300" equals the item totals, 300 + 1000.
        Paso("PagoCF", fiscal.PagoCF("1300", "Efectivo", 1), "13.00 in cash")
        Paso("Cerrar", fiscal.Cerrar())

        lResult = fiscal.ObtenerContadores()
        With fiscal.RetornoContadores
            Paso("ObtenerContadores", lResult, "last invoice " & .uiUltFacturaAbierta & ", last cancelled " & .uiUltFacturaAnulada)
        End With

        lResult = fiscal.ObtenerReporteMf("")
        With fiscal.RetornoMF
            ' These totals are scaled by 100, like the subtotal.
            Paso("ObtenerReporteMf", lResult, "day's sales E " & (.uiTotVenta_E / 100).ToString("F2") & ", G " & (.uiTotVenta_G / 100).ToString("F2"))
        End With

        Paso("ReporteX", fiscal.ReporteX())
        Paso("CerrarPuerto", fiscal.CerrarPuerto())
        Return 0
    End Function

End Module
