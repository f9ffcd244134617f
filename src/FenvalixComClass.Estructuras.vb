' Declares the value types nested in FenvalixComClass, one structure per kind of returned data,
' each made only of public fields with no behavior. Every structure carries sequential layout, so
' when an instance is marshalled to or from unmanaged memory its fields sit in exactly the order
' declared here. Adding, removing, reordering or retyping any field therefore changes the layout
' native code sees, even though managed code that reads fields by name still compiles. Each
' structure is a value type, so assigning or passing one copies all its fields and nothing is
' shared between holders.
Imports System.Runtime.InteropServices

Partial Public Class FenvalixComClass

    ''' <summary>
    ''' The two unsigned 32-bit fields pack back to back with no padding, giving an 8-byte unmanaged
    ''' block.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoAbrirFactura
        Public uiNumeroFactura As UInt32
        Public uiUltNumeroCancelado As UInt32
    End Structure

    ''' <summary>
    ''' Four consecutive UInt32 counters, 16 bytes in all, with each field at a multiple of 4.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoContadores
        Public uiUltFacturaAbierta As UInt32
        Public uiUltFacturaAnulada As UInt32
        Public uiUltNCAbierta As UInt32
        Public uiUltNCAnulada As UInt32
    End Structure

    ''' <summary>
    ''' The three sTasa fields and sNumDecimales are unsigned 32-bit integers despite their prefix,
    ''' while sTasaIGTF is a String, so code filling or reading them must use those declared types.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoMI
        Public sDescriptorOrganismoHacienda As String
        Public sRif As String
        Public sTasa_1 As UInt32
        Public sTasa_2 As UInt32
        Public sTasa_3 As UInt32
        Public sNumDecimales As UInt32
        Public sDescMoneda As String
        Public sAbreviacionMoneda As String
        Public sMetodoImpuesto As String
        Public sSerial As String
        Public sFecha As String
        Public sHora As String
        Public sTasaIGTF As String
    End Structure

    ''' <summary>
    ''' Counters and amounts are kept as separate fields, so a value under the same suffix can exist
    ''' both as a UInt32 and as a Double at different offsets.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoMF
        Public uiUltNumZ As UInt32
        Public sFechaHoraUltNumZ As String

        ''' <summary>
        ''' The Venta, Dev and Des groups each repeat the suffixes E, G, R and A in that order; the
        ''' Double block below repeats the same twelve names.
        ''' </summary>
        Public uiTotVenta_E As UInt32
        Public uiTotVenta_G As UInt32
        Public uiTotVenta_R As UInt32
        Public uiTotVenta_A As UInt32
        Public uiTotDev_E As UInt32
        Public uiTotDev_G As UInt32
        Public uiTotDev_R As UInt32
        Public uiTotDev_A As UInt32
        Public uiTotDes_E As UInt32
        Public uiTotDes_G As UInt32
        Public uiTotDes_R As UInt32
        Public uiTotDes_A As UInt32

        ''' <summary>
        ''' With default packing, unmanaged code aligns each Double to 8 bytes, so padding may
        ''' appear between the preceding UInt32 run and this field.
        ''' </summary>
        Public llTotVenta_E As Double
        Public llTotVenta_G As Double
        Public llTotVenta_R As Double
        Public llTotVenta_A As Double
        Public llTotDev_E As Double
        Public llTotDev_G As Double
        Public llTotDev_R As Double
        Public llTotDev_A As Double
        Public llTotDes_E As Double
        Public llTotDes_G As Double
        Public llTotDes_R As Double
        Public llTotDes_A As Double

        ''' <summary>
        ''' These three are signed Integer fields, unlike the unsigned counters around them.
        ''' </summary>
        Public uiAlicuota_G As Integer
        Public uiAlicuota_R As Integer
        Public uiAlicuota_A As Integer

        Public uiTotalFacturasEmitidas As UInt32
        Public sFechaHoraUltFactura As String
        Public uiTotalFacturasDiarias As UInt32
        Public uiTotalNCDiarias As UInt32
        Public uiNumDecimales As UInt32
        Public sAbreviacionMoneda As String
        Public sSerial As String
        Public sFechaHoraActual As String
        Public uiTotPercibidoFc As UInt32
        Public uiTotPercibidoNc As UInt32
        Public uiPagoDivisas As UInt32
        Public llTasaIGTF As Double
        Public llBaseIGTFFactura As Double
        Public llImpuestoIGTFFactura As Double
        Public llBaseIGTFNC As Double
        Public llImpuestoIGTFNC As Double

    End Structure

    ''' <summary>
    ''' Unlike stRetornoMF, amounts here are all Double, and the Iva groups have only G, R and A
    ''' while each Bi group has all four suffixes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoMF2
        Public sData As String
        Public uiUltNumZ As UInt32
        Public sFechaHoraUltNumZ As String

        Public llBiVenta_E As Double
        Public llBiVenta_G As Double
        Public llBiVenta_R As Double
        Public llBiVenta_A As Double
        ''' <summary>
        ''' The Iva block of each group follows its Bi block directly, so inserting an E field here
        ''' would shift every later offset.
        ''' </summary>
        Public llIvaVenta_G As Double
        Public llIvaVenta_R As Double
        Public llIvaVenta_A As Double

        Public llBiDev_E As Double
        Public llBiDev_G As Double
        Public llBiDev_R As Double
        Public llBiDev_A As Double
        Public llIvaDev_G As Double
        Public llIvaDev_R As Double
        Public llIvaDev_A As Double

        Public llBiDes_E As Double
        Public llBiDes_G As Double
        Public llBiDes_R As Double
        Public llBiDes_A As Double
        Public llIvaDes_G As Double
        Public llIvaDes_R As Double
        Public llIvaDes_A As Double

        ''' <summary>
        ''' The rates are Double here, whereas stRetornoMF declares its equivalents as Integer.
        ''' </summary>
        Public llAlicuota_G As Double
        Public llAlicuota_R As Double
        Public llAlicuota_A As Double

        Public uiTotalFacturasEmitidas As UInt32
        Public sFechaHoraUltFactura As String
        Public uiTotalFacturasDiarias As UInt32
        Public uiUltimoNf As UInt32
        Public uiTotalNfDiarias As UInt32
        Public sFechaHoraUltNf As String
        Public uiTotalFacturasAnulDiarias As UInt32
        Public uiUltimaFacturaAnulada As UInt32
        Public uiTotalNcDiarias As UInt32
        Public uiTotalNcEmitidas As UInt32
        Public sFechaHoraUltNc As String
        Public uiTotalNcAnulDiarias As UInt32
        Public uiUltimaNcAnulada As UInt32
        Public uiTotalRmf As UInt32
        Public uiUltimoRmf As UInt32
        Public sFechaHoraUltRmf As String
        Public uiNumDecimales As UInt32
        Public sAbreviacionMoneda As String
        Public sSerial As String
        Public sFechaHoraActual As String
        ''' <summary>
        ''' These three totals are Double, while stRetornoMF uses UInt32 for its same-named
        ''' percibido and divisas fields.
        ''' </summary>
        Public llTotPercibidoFc As Double
        Public llTotPercibidoNc As Double
        Public llPagoDivisas As Double
        Public sEstadoEnvio As String
        Public llTasaIGTF As Double
        Public llBaseIGTFFactura As Double
        Public llImpuestoIGTFFactura As Double
        Public llBaseIGTFNC As Double
        Public llImpuestoIGTFNC As Double

    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerInfoRed
        Public sIpAddress As String
        Public sSsid As String
        Public sSignalQty As String
    End Structure

    ''' <summary>
    ''' uiID and uiEspacio are unsigned integers between two strings, while the size is carried as
    ''' the String sTamaño.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerInfoSD
        Public sSerial As String
        Public sRif As String
        Public uiID As UInt32
        Public uiEspacio As UInt32
        Public sTamaño As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerUrl
        Public sUrl As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerListaRedes
        Public sListaRedes As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerInfoVcom
        Public sModelo As String
        Public sVersion As String
        Public sTerminalId As String
        Public sMacAddr As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerEstadoConexion
        Public sEstado As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerAnchoCarro
        Public uiCW As UInt32
    End Structure

    ''' <summary>
    ''' Worked layout with default packing: uiSubtotal at offset 0, four bytes of padding,
    ''' llSubtotal at offset 8, 16 bytes total.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoSubtotal
        Public uiSubtotal As UInt32
        Public llSubtotal As Double
    End Structure

    ''' <summary>
    ''' Nine Doubles fill offsets 0 to 71, uiCantidadItems sits at 72, four bytes of padding follow,
    ''' and llTotIGTF lands at 80, giving 88 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoSubtotalT
        Public llSubtotal As Double
        Public llTotVenta_E As Double
        Public llTotVenta_G As Double
        Public llTotAlicuotaG As Double
        Public llTotVenta_R As Double
        Public llTotAlicuotaR As Double
        Public llTotVenta_A As Double
        Public llTotAlicuotaA As Double
        Public llTotVenta_P As Double
        Public uiCantidadItems As UInt32
        Public llTotIGTF As Double
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoStatusImpresora
        Public sStatus As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoTasaDivisa
        Public llTasaDivisa As Double
    End Structure

    ''' <summary>
    ''' Field widths vary: three UInt16, then two UInt32 capacities, then usCapacidadRestanteMf,
    ''' which is declared UInt32, and a String for the remaining Ma capacity.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerCaracteristicasFirmware
        Public sIdPais As String
        ''' <summary>
        ''' Two adjacent UInt16 fields hold the version as separate high and low parts.
        ''' </summary>
        Public usVersionFwH As UInt16
        Public usVersionFwL As UInt16
        Public sMarca As String
        Public sModelo As String
        Public usIdMecanismo As UInt16
        Public uiCapacidadMf As UInt32
        Public uiCapacidadMa As UInt32
        Public usCapacidadRestanteMf As UInt32
        Public sCapacidadRestanteMa As String
    End Structure

    ''' <summary>
    ''' The three tax rates are UInt16 here, narrower than the UInt32 rates in stRetornoMI.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerDatosFiscalizacion
        Public sRazonSocialContribuyente As String
        Public sDireccionFiscalContribuyente As String
        Public sRifContribuyente As String
        Public usTasa1 As UInt16
        Public usTasa2 As UInt16
        Public usTasa3 As UInt16
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerDatosSerializacion
        Public sSerialFiscal As String
        Public sSerialPrinter As String
        Public sSerialKit As String
        Public sSerialMf As String
        Public sSerialMa As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerFechaHora
        Public sFecha As String
        Public sHora As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerLineas
        Public sLinea As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoObtenerVersionFirmware
        Public sVersionFw As String
    End Structure

    ''' <summary>
    ''' Two strings carry the textual status, followed by individual Byte fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoStatus
        Public sStatus As String
        Public sStatusFiscal As String
        ''' <summary>
        ''' The seven Byte fields occupy consecutive bytes with no padding between them, one byte
        ''' each.
        ''' </summary>
        Public bCK_STI As Byte
        Public bCK_STV As Byte
        Public bCK_IMP As Byte
        Public bCK_PRT As Byte
        Public bCK_INT As Byte
        Public bCK_SI2 As Byte
        Public bCK_VAL As Byte
    End Structure

    ''' <summary>
    ''' A single UInt32, so the unmanaged block is exactly 4 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure stRetornoUltimoCodigoRespuesta
        Public uiCodeResp As UInt32
    End Structure

End Class
