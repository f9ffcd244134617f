' Queries the fiscal device over the serial link for its fiscal-memory, transaction-memory and
' general-information reports, and unpacks each reply into the class-level result members
' pRetornoMF, pRetornoMF2 and pRetornoMI. Every method runs the same sequence: NewMessage,
' AddMessageField with a two-character command and sometimes a four-digit Z number,
' SendSerialMessage, a busy poll of GetCommunicationState until it leaves PORT_IDLE, a
' GetLastCommError check, then GetResponseField for field 1. The reply is decoded as ASCII,
' stripped of NUL padding, and parsed either by walking '*' separators and fixed-width slices or
' by splitting on '*' and reading by index. Each method returns 0 on success, the nonzero code
' from the send or the error check, or UNKNOWN_ERROR when anything throws, including a parse
' failure partway through. ObtenerReporteMf2 and ObtenerReporteMt both write pRetornoMF2, so its
' members hold whichever of the two parsed most recently.
Partial Public Class FenvalixComClass


#Region "Declaracion de la estructura de retorno"

#End Region

#Region "Comando Cierre X Z asociado a la maquina FENVALIX3FPI"
    ''' <summary>
    ''' Este comando permite consultar la información asociada a las ventas, iva, descuentos
    ''' devoluciones en los cuatro contadores de alicuotas (exentos,reducida,general,adicional)
    ''' </summary>
    Function ObtenerReporteMf(sNumZ As String) As UShort
        Dim lLength As UInt32
        Dim lRes As UInt32
        ' Declared with upper bound 1024, so the array holds 1025 bytes; every byte starts at
        ' zero, which the NUL trim below relies on to drop the unused tail.
        Dim pData(1024) As Byte
        ' Consumed from the front: each field is cut off with Remove after it is read, so position
        ' 1 of Mid always points at the next field.
        Dim sBufftmp As String = ""  'Guarda la informacion de la respuesta en el puerto serial
        ' Zero-based position of the next '*' in sBufftmp; used as a length for the 1-based
        ' Strings.Mid, so Mid(s, 1, pos) returns exactly the characters before the separator.
        Dim iPosicionCaracterLimite As Int32

        'Comando para obtener el reporte mf
        Try
            NewMessage()
            ' An empty sNumZ selects command Y1 with no argument; any other value selects Y4
            ' followed by the Z number. A Nothing sNumZ throws on .Length and the Catch turns that
            ' into UNKNOWN_ERROR.
            If (sNumZ.Length = 0) Then
                'Se va a pedir el X1
                AddMessageField("Y1", 2)
            Else
                'Se va a pedir el X0,XZ en este caso se agrega el numero de Z a consultar
                AddMessageField("Y4", 2)
                ' PadLeft makes the number four characters wide, e.g. "12" becomes "0012"; a value
                ' already longer than four characters is left unchanged.
                AddMessageField(sNumZ.PadLeft(4, "0"), 4)
            End If
            'Hasta aquI tenemos armado el comando para consultar el reporte MF
            lRes = SendSerialMessage(2000)      'Se envia el commando
            ' A nonzero send result is returned directly, before any polling or parsing, and
            ' pRetornoMF keeps its previous values.
            If lRes <> 0 Then
                Return lRes
            End If

            'Enciclo hasta que la comunicacion se acabe y se retorne un resulta de recepcion
            Do
                ' The loop polls with no pause and ends only once the state is no longer PORT_IDLE.
                lRes = GetCommunicationState()
            Loop Until lRes <> PORT_IDLE

            ' The poll only tells that the exchange ended; this error code decides whether the
            ' reply may be read at all.
            lRes = GetLastCommError()
            If lRes <> 0 Then
                Return lRes
            End If

            'Obtenemos el resultado de la operacion realizada
            GetResponseField(pData, lLength, 1)
            ' Decodes the whole buffer, not just the received bytes, so the unused zero bytes
            ' become NUL characters that the next line strips from both ends.
            sBufftmp = System.Text.Encoding.ASCII.GetString(pData)
            sBufftmp = sBufftmp.Trim({Chr(0)})

            ' A reply that is empty or only spaces skips parsing; the method then returns the 0
            ' left by GetLastCommError and pRetornoMF is not changed.
            If Strings.Len(Strings.Trim(sBufftmp)) > 0 Then
                iPosicionCaracterLimite = 0
                ' Worked example: with sBufftmp = "123*..." IndexOf gives 3, Mid(..., 1, 3) yields
                ' "123" and Remove(0, 4) drops the digits and the separator. If no '*' is present
                ' IndexOf returns -1, Mid rejects the negative length and the exception ends in
                ' UNKNOWN_ERROR.
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                ' The first token is the last Z number; an empty token or non-digit text makes
                ' Convert.ToUInt32 throw, which also ends in UNKNOWN_ERROR.
                pRetornoMF.uiUltNumZ = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                ' The date-time after the Z number is a fixed 12 characters with no separator, so
                ' it is cut by width rather than by searching for '*'.
                pRetornoMF.sFechaHoraUltNumZ = Strings.Mid(sBufftmp, 1, 12)
                sBufftmp = sBufftmp.Remove(0, 12)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                ' From here the sales, returns and discounts counters for E, G, R and A, then the
                ' three rates, follow the same take-then-remove pattern in the order the reply
                ' sends them; reordering any pair would shift every later value into the wrong
                ' member.
                pRetornoMF.uiTotVenta_E = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotVenta_G = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotVenta_R = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotVenta_A = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotDev_E = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotDev_G = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotDev_R = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotDev_A = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotDes_E = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotDes_G = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotDes_R = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotDes_A = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiAlicuota_G = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiAlicuota_R = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiAlicuota_A = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotalFacturasEmitidas = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                ' The last-invoice date-time is again a fixed 12-character slice with no
                ' separator.
                pRetornoMF.sFechaHoraUltFactura = Strings.Mid(sBufftmp, 1, 12)
                sBufftmp = sBufftmp.Remove(0, 12)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotalFacturasDiarias = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMF.uiTotalNCDiarias = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                ' The decimals count is a single digit with no separator, followed directly by a
                ' 3-character currency abbreviation, a 10-character serial and a 12-character
                ' current date-time.
                pRetornoMF.uiNumDecimales = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, 1))
                sBufftmp = sBufftmp.Remove(0, 1)
                pRetornoMF.sAbreviacionMoneda = Strings.Mid(sBufftmp, 1, 3)
                sBufftmp = sBufftmp.Remove(0, 3)
                pRetornoMF.sSerial = Strings.Mid(sBufftmp, 1, 10)
                sBufftmp = sBufftmp.Remove(0, 10)
                pRetornoMF.sFechaHoraActual = Strings.Mid(sBufftmp, 1, 12)
                sBufftmp = sBufftmp.Remove(0, 12)
                ' Anything left after the current date-time is an optional tail; when the reply
                ' ends there, the perceived totals, foreign-currency payment and IGTF members are
                ' not assigned and keep the values from an earlier call.
                If Not sBufftmp = "" Then
                    iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                    pRetornoMF.uiTotPercibidoFc = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                    sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                    iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                    pRetornoMF.uiTotPercibidoNc = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                    sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                    iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                    pRetornoMF.uiPagoDivisas = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                    sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                    iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                    ' This field is located and removed without being stored, so the next IndexOf
                    ' starts at the IGTF rate.
                    sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                    iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                    pRetornoMF.llTasaIGTF = Convert.ToDouble(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                    sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                    iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                    pRetornoMF.llBaseIGTFFactura = Convert.ToDouble(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                    sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                    iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                    pRetornoMF.llImpuestoIGTFFactura = Convert.ToDouble(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                    sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                    iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                    pRetornoMF.llBaseIGTFNC = Convert.ToDouble(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))
                    sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                    ' The final value has no trailing '*' to search for, so the whole remainder is
                    ' converted.
                    pRetornoMF.llImpuestoIGTFNC = Convert.ToDouble(sBufftmp)
                End If
            End If
        Catch ex As Exception
            ' Any exception, whether from the serial calls, a missing separator or a non-numeric
            ' field, lands here; members assigned before the failure keep their new values.
            lRes = UNKNOWN_ERROR
        End Try

        Return lRes
    End Function

    ''' <summary>
    ''' Esta función tiene la misma finalidad que la anterior (ObtenerReporteMf), 
    ''' con la diferencia que devuelve los valores en formato alfanumérico.
    ''' Este comando permite consultar la información asociada a las ventas, iva, descuentos
    ''' devoluciones en los cuatro contadores de alicuotas (exentos,reducida,general,adicional)
    ''' </summary>
    Function ObtenerReporteMf2(sNumZ As String) As UShort
        Dim lLength As UInt32
        Dim lRes As UInt32
        ' Upper bound 2048, so this buffer holds 2049 bytes, about twice that of ObtenerReporteMf.
        Dim pData(2048) As Byte
        ' Holds the reply split on '*'; fields are read by fixed index, so the position of a value
        ' in the reply decides which member receives it.
        Dim sBufftmp() As String 'Guarda la informacion de la respuesta en el puerto serial
        Dim sComando As String

        'Comando para obtener el reporte mf2
        Try
            NewMessage()
            ' The command sent is kept in sComando because the reply layout is chosen from
            ' it below.
            If (sNumZ.Length = 0) Then
                'Se va a pedir el X1
                sComando = "Y6"
                AddMessageField(sComando, 2)
            Else
                'Se va a pedir el X0,XZ en este caso se agrega el numero de Z a consultar
                sComando = "Y8"
                AddMessageField(sComando, 2)
                ' Same four-digit padding as ObtenerReporteMf, e.g. "7" becomes "0007".
                AddMessageField(sNumZ.PadLeft(4, "0"), 4)
            End If
            'Hasta aquI tenemos armado el comando para consultar el reporte MF
            lRes = SendSerialMessage(2000)      'Se envia el commando
            If lRes <> 0 Then
                Return lRes
            End If

            'Enciclo hasta que la comunicacion se acabe y se retorne un resulta de recepcion
            Do
                lRes = GetCommunicationState()
            Loop Until lRes <> PORT_IDLE

            lRes = GetLastCommError()
            If lRes <> 0 Then
                Return lRes
            End If

            'Obtenemos el resultado de la operacion realizada
            GetResponseField(pData, lLength, 1)
            ' The trimmed raw reply is stored in sData before parsing, so it is kept even if a
            ' later conversion throws.
            pRetornoMF2.sData = System.Text.Encoding.ASCII.GetString(pData).Trim({Chr(0)})

            ' A blank reply skips parsing; sData is then the only member updated.
            If Strings.Len(Strings.Trim(pRetornoMF2.sData)) > 0 Then
                sBufftmp = pRetornoMF2.sData.Split("*")
                ' Convert.ToUInt16 limits the Z number to 0 through 65535; a larger value throws
                ' and the method returns UNKNOWN_ERROR.
                pRetornoMF2.uiUltNumZ = Convert.ToUInt16(sBufftmp(0))
                pRetornoMF2.sFechaHoraUltNumZ = sBufftmp(1)
                ' Amounts arrive as integers in hundredths and are divided by 100, e.g. "123456"
                ' becomes 1234.56. Indices 2 to 22 are the sales, returns and discounts groups,
                ' each with four bases (E, G, R, A) and three taxes (G, R, A).
                pRetornoMF2.llBiVenta_E = Convert.ToDouble(sBufftmp(2)) / 100
                pRetornoMF2.llBiVenta_G = Convert.ToDouble(sBufftmp(3)) / 100
                pRetornoMF2.llBiVenta_R = Convert.ToDouble(sBufftmp(4)) / 100
                pRetornoMF2.llBiVenta_A = Convert.ToDouble(sBufftmp(5)) / 100
                pRetornoMF2.llIvaVenta_G = Convert.ToDouble(sBufftmp(6)) / 100
                pRetornoMF2.llIvaVenta_R = Convert.ToDouble(sBufftmp(7)) / 100
                pRetornoMF2.llIvaVenta_A = Convert.ToDouble(sBufftmp(8)) / 100
                pRetornoMF2.llBiDev_E = Convert.ToDouble(sBufftmp(9)) / 100
                pRetornoMF2.llBiDev_G = Convert.ToDouble(sBufftmp(10)) / 100
                pRetornoMF2.llBiDev_R = Convert.ToDouble(sBufftmp(11)) / 100
                pRetornoMF2.llBiDev_A = Convert.ToDouble(sBufftmp(12)) / 100
                pRetornoMF2.llIvaDev_G = Convert.ToDouble(sBufftmp(13)) / 100
                pRetornoMF2.llIvaDev_R = Convert.ToDouble(sBufftmp(14)) / 100
                pRetornoMF2.llIvaDev_A = Convert.ToDouble(sBufftmp(15)) / 100
                pRetornoMF2.llBiDes_E = Convert.ToDouble(sBufftmp(16)) / 100
                pRetornoMF2.llBiDes_G = Convert.ToDouble(sBufftmp(17)) / 100
                pRetornoMF2.llBiDes_R = Convert.ToDouble(sBufftmp(18)) / 100
                pRetornoMF2.llBiDes_A = Convert.ToDouble(sBufftmp(19)) / 100
                pRetornoMF2.llIvaDes_G = Convert.ToDouble(sBufftmp(20)) / 100
                pRetornoMF2.llIvaDes_R = Convert.ToDouble(sBufftmp(21)) / 100
                pRetornoMF2.llIvaDes_A = Convert.ToDouble(sBufftmp(22)) / 100
                ' The Y6 reply puts the rates right after index 22, while the Y8 reply places them
                ' at index 37, so the Y8 block is the same list shifted by 14 positions and
                ' indices 23 to 36 of a Y8 reply are not read.
                If sComando = "Y6" Then
                    pRetornoMF2.llAlicuota_G = Convert.ToDouble(sBufftmp(23)) / 100
                    pRetornoMF2.llAlicuota_R = Convert.ToDouble(sBufftmp(24)) / 100
                    pRetornoMF2.llAlicuota_A = Convert.ToDouble(sBufftmp(25)) / 100
                    ' Invoice and note counters are whole numbers and are converted without
                    ' scaling, unlike the amounts.
                    pRetornoMF2.uiTotalFacturasEmitidas = Convert.ToUInt32(sBufftmp(26))
                    pRetornoMF2.sFechaHoraUltFactura = sBufftmp(27)
                    pRetornoMF2.uiTotalFacturasDiarias = Convert.ToUInt32(sBufftmp(28))
                    pRetornoMF2.uiTotalNfDiarias = Convert.ToUInt32(sBufftmp(29))
                    pRetornoMF2.uiUltimoNf = Convert.ToUInt32(sBufftmp(30))
                    pRetornoMF2.sFechaHoraUltNf = sBufftmp(31)
                    pRetornoMF2.uiTotalFacturasAnulDiarias = Convert.ToUInt32(sBufftmp(32))
                    pRetornoMF2.uiUltimaFacturaAnulada = Convert.ToUInt32(sBufftmp(33))
                    pRetornoMF2.uiTotalNcDiarias = Convert.ToUInt32(sBufftmp(34))
                    pRetornoMF2.uiTotalNcEmitidas = Convert.ToUInt32(sBufftmp(35))
                    pRetornoMF2.sFechaHoraUltNc = sBufftmp(36)
                    pRetornoMF2.uiTotalNcAnulDiarias = Convert.ToUInt32(sBufftmp(37))
                    pRetornoMF2.uiUltimaNcAnulada = Convert.ToUInt32(sBufftmp(38))
                    pRetornoMF2.uiTotalRmf = Convert.ToUInt32(sBufftmp(39))
                    pRetornoMF2.uiUltimoRmf = Convert.ToUInt32(sBufftmp(40))
                    pRetornoMF2.sFechaHoraUltRmf = sBufftmp(41)
                    ' Decimals and currency abbreviation are not read from this reply; they are
                    ' set to the fixed values 2 and "Bs.".
                    pRetornoMF2.uiNumDecimales = 2
                    pRetornoMF2.sAbreviacionMoneda = "Bs."
                    pRetornoMF2.sSerial = sBufftmp(42)
                    pRetornoMF2.sFechaHoraActual = sBufftmp(43)
                    pRetornoMF2.llTotPercibidoFc = Convert.ToDouble(sBufftmp(44)) / 100
                    pRetornoMF2.llTotPercibidoNc = Convert.ToDouble(sBufftmp(45)) / 100
                    pRetornoMF2.llPagoDivisas = Convert.ToDouble(sBufftmp(46)) / 100
                    ' The send state is kept as the raw text of its field.
                    pRetornoMF2.sEstadoEnvio = sBufftmp(47)
                    ' Unlike ObtenerReporteMf, the IGTF rate and amounts are divided by 100 here.
                    pRetornoMF2.llTasaIGTF = Convert.ToDouble(sBufftmp(48)) / 100
                    pRetornoMF2.llBaseIGTFFactura = Convert.ToDouble(sBufftmp(49)) / 100
                    pRetornoMF2.llImpuestoIGTFFactura = Convert.ToDouble(sBufftmp(50)) / 100
                    pRetornoMF2.llBaseIGTFNC = Convert.ToDouble(sBufftmp(51)) / 100
                    pRetornoMF2.llImpuestoIGTFNC = Convert.ToDouble(sBufftmp(52)) / 100
                Else
                    ' Same field order as the Y6 branch with each index 14 higher; a reply with
                    ' fewer than 67 fields gives an index out of range and the method returns
                    ' UNKNOWN_ERROR, while the Y6 branch needs at least 53.
                    pRetornoMF2.llAlicuota_G = Convert.ToDouble(sBufftmp(37)) / 100
                    pRetornoMF2.llAlicuota_R = Convert.ToDouble(sBufftmp(38)) / 100
                    pRetornoMF2.llAlicuota_A = Convert.ToDouble(sBufftmp(39)) / 100
                    pRetornoMF2.uiTotalFacturasEmitidas = Convert.ToUInt32(sBufftmp(40))
                    pRetornoMF2.sFechaHoraUltFactura = sBufftmp(41)
                    pRetornoMF2.uiTotalFacturasDiarias = Convert.ToUInt32(sBufftmp(42))
                    pRetornoMF2.uiTotalNfDiarias = Convert.ToUInt32(sBufftmp(43))
                    pRetornoMF2.uiUltimoNf = Convert.ToUInt32(sBufftmp(44))
                    pRetornoMF2.sFechaHoraUltNf = sBufftmp(45)
                    pRetornoMF2.uiTotalFacturasAnulDiarias = Convert.ToUInt32(sBufftmp(46))
                    pRetornoMF2.uiUltimaFacturaAnulada = Convert.ToUInt32(sBufftmp(47))
                    pRetornoMF2.uiTotalNcDiarias = Convert.ToUInt32(sBufftmp(48))
                    pRetornoMF2.uiTotalNcEmitidas = Convert.ToUInt32(sBufftmp(49))
                    pRetornoMF2.sFechaHoraUltNc = sBufftmp(50)
                    pRetornoMF2.uiTotalNcAnulDiarias = Convert.ToUInt32(sBufftmp(51))
                    pRetornoMF2.uiUltimaNcAnulada = Convert.ToUInt32(sBufftmp(52))
                    pRetornoMF2.uiTotalRmf = Convert.ToUInt32(sBufftmp(53))
                    pRetornoMF2.uiUltimoRmf = Convert.ToUInt32(sBufftmp(54))
                    pRetornoMF2.sFechaHoraUltRmf = sBufftmp(55)
                    pRetornoMF2.uiNumDecimales = 2
                    pRetornoMF2.sAbreviacionMoneda = "Bs."
                    pRetornoMF2.sSerial = sBufftmp(56)
                    pRetornoMF2.sFechaHoraActual = sBufftmp(57)
                    pRetornoMF2.llTotPercibidoFc = Convert.ToDouble(sBufftmp(58)) / 100
                    pRetornoMF2.llTotPercibidoNc = Convert.ToDouble(sBufftmp(59)) / 100
                    pRetornoMF2.llPagoDivisas = Convert.ToDouble(sBufftmp(60)) / 100
                    pRetornoMF2.sEstadoEnvio = sBufftmp(61)
                    pRetornoMF2.llTasaIGTF = Convert.ToDouble(sBufftmp(62)) / 100
                    pRetornoMF2.llBaseIGTFFactura = Convert.ToDouble(sBufftmp(63)) / 100
                    pRetornoMF2.llImpuestoIGTFFactura = Convert.ToDouble(sBufftmp(64)) / 100
                    pRetornoMF2.llBaseIGTFNC = Convert.ToDouble(sBufftmp(65)) / 100
                    pRetornoMF2.llImpuestoIGTFNC = Convert.ToDouble(sBufftmp(66)) / 100
                End If
            End If
        Catch ex As Exception
            ' As in ObtenerReporteMf, members assigned before the exception keep their new values.
            lRes = UNKNOWN_ERROR
        End Try

        Return lRes
    End Function

    ''' <summary>
    ''' Información en Formato Alfanumérico
    ''' </summary>
    Function ObtenerReporteMt() As UInt16

        Dim lLength As UInt32
        Dim lRes As UInt32
        Dim pData(2048) As Byte
        Dim sBufftmp() As String

        'Comando para obtener el reporte mt
        Try
            NewMessage()
            ' Y7 takes no argument; its reply fills the same pRetornoMF2 members as
            ' ObtenerReporteMf2, but the sales base starts at index 0.
            AddMessageField("Y7", 2)

            lRes = SendSerialMessage(2000)      'Se envia el commando
            If lRes <> 0 Then
                Return lRes
            End If

            Do
                lRes = GetCommunicationState()
            Loop Until lRes <> PORT_IDLE

            lRes = GetLastCommError()
            If lRes <> 0 Then
                Return lRes
            End If

            'Obtenemos el resultado de la operacion realizada
            GetResponseField(pData, lLength, 1)

            ' As in ObtenerReporteMf2, the raw text is saved in sData before any field is parsed.
            pRetornoMF2.sData = System.Text.Encoding.ASCII.GetString(pData).Trim({Chr(0)})

            If Strings.Len(Strings.Trim(pRetornoMF2.sData)) > 0 Then
                sBufftmp = pRetornoMF2.sData.Split("*")
                'Realmente no retorna ultima Z
                pRetornoMF2.uiUltNumZ = 0
                ' Members this reply does not carry are reset to 0 or vbNullString rather than
                ' left alone, so no value from an earlier ObtenerReporteMf2 call survives in them.
                pRetornoMF2.sFechaHoraUltNumZ = vbNullString
                pRetornoMF2.llBiVenta_E = Convert.ToDouble(sBufftmp(0)) / 100
                pRetornoMF2.llBiVenta_G = Convert.ToDouble(sBufftmp(1)) / 100
                pRetornoMF2.llBiVenta_R = Convert.ToDouble(sBufftmp(2)) / 100
                pRetornoMF2.llBiVenta_A = Convert.ToDouble(sBufftmp(3)) / 100
                pRetornoMF2.llIvaVenta_G = Convert.ToDouble(sBufftmp(4)) / 100
                pRetornoMF2.llIvaVenta_R = Convert.ToDouble(sBufftmp(5)) / 100
                pRetornoMF2.llIvaVenta_A = Convert.ToDouble(sBufftmp(6)) / 100
                pRetornoMF2.llBiDev_E = Convert.ToDouble(sBufftmp(7)) / 100
                pRetornoMF2.llBiDev_G = Convert.ToDouble(sBufftmp(8)) / 100
                pRetornoMF2.llBiDev_R = Convert.ToDouble(sBufftmp(9)) / 100
                pRetornoMF2.llBiDev_A = Convert.ToDouble(sBufftmp(10)) / 100
                pRetornoMF2.llIvaDev_G = Convert.ToDouble(sBufftmp(11)) / 100
                pRetornoMF2.llIvaDev_R = Convert.ToDouble(sBufftmp(12)) / 100
                pRetornoMF2.llIvaDev_A = Convert.ToDouble(sBufftmp(13)) / 100
                pRetornoMF2.llBiDes_E = Convert.ToDouble(sBufftmp(14)) / 100
                pRetornoMF2.llBiDes_G = Convert.ToDouble(sBufftmp(15)) / 100
                pRetornoMF2.llBiDes_R = Convert.ToDouble(sBufftmp(16)) / 100
                pRetornoMF2.llBiDes_A = Convert.ToDouble(sBufftmp(17)) / 100
                pRetornoMF2.llIvaDes_G = Convert.ToDouble(sBufftmp(18)) / 100
                pRetornoMF2.llIvaDes_R = Convert.ToDouble(sBufftmp(19)) / 100
                pRetornoMF2.llIvaDes_A = Convert.ToDouble(sBufftmp(20)) / 100
                ' The rates are not in this reply and are set to 0.
                pRetornoMF2.llAlicuota_G = 0
                pRetornoMF2.llAlicuota_R = 0
                pRetornoMF2.llAlicuota_A = 0
                ' Daily invoices come before the total issued here, the reverse of their order in
                ' the Y6 and Y8 replies.
                pRetornoMF2.uiTotalFacturasDiarias = Convert.ToUInt32(sBufftmp(21))
                pRetornoMF2.uiTotalFacturasEmitidas = Convert.ToUInt32(sBufftmp(22))
                ' Index 23 joins a 12-character date-time with the daily NF count and no
                ' separator; e.g. a 15-character field gives the date-time from characters 1 to 12
                ' and the count from the last 3. A field shorter than 12 characters makes the
                ' Right length negative, which throws.
                pRetornoMF2.sFechaHoraUltFactura = Strings.Left(sBufftmp(23), 12)
                pRetornoMF2.uiTotalNfDiarias = Convert.ToUInt32(Strings.Right(sBufftmp(23), sBufftmp(23).Length - 12))
                pRetornoMF2.uiUltimoNf = Convert.ToUInt32(sBufftmp(24))
                pRetornoMF2.sFechaHoraUltNf = vbNullString
                pRetornoMF2.uiTotalFacturasAnulDiarias = Convert.ToUInt32(sBufftmp(25))
                pRetornoMF2.uiUltimaFacturaAnulada = Convert.ToUInt32(sBufftmp(26))
                pRetornoMF2.uiTotalNcDiarias = Convert.ToUInt32(sBufftmp(27))
                pRetornoMF2.uiTotalNcEmitidas = Convert.ToUInt32(sBufftmp(28))
                pRetornoMF2.sFechaHoraUltNc = vbNullString
                pRetornoMF2.uiTotalNcAnulDiarias = 0
                pRetornoMF2.uiUltimaNcAnulada = 0
                pRetornoMF2.uiTotalRmf = 0
                pRetornoMF2.uiUltimoRmf = 0
                pRetornoMF2.sFechaHoraUltRmf = vbNullString
                pRetornoMF2.uiNumDecimales = 2
                pRetornoMF2.sAbreviacionMoneda = "Bs."
                ' Index 29 packs a 10-character serial, a 12-character date-time starting at
                ' position 11, and the FC perceived amount in whatever follows character 22; e.g.
                ' a 26-character field gives an amount from its last 4 characters, then divided by
                ' 100.
                pRetornoMF2.sSerial = Strings.Left(sBufftmp(29), 10)
                pRetornoMF2.sFechaHoraActual = Strings.Mid(sBufftmp(29), 11, 12)
                pRetornoMF2.llTotPercibidoFc = Convert.ToDouble(Strings.Right(sBufftmp(29), sBufftmp(29).Length - 22)) / 100
                pRetornoMF2.llTotPercibidoNc = Convert.ToDouble(sBufftmp(30)) / 100
                pRetornoMF2.llPagoDivisas = Convert.ToDouble(sBufftmp(31)) / 100
                ' The send state is not part of this reply and is cleared.
                pRetornoMF2.sEstadoEnvio = vbNullString
                pRetornoMF2.llTasaIGTF = Convert.ToDouble(sBufftmp(32)) / 100
                pRetornoMF2.llBaseIGTFFactura = Convert.ToDouble(sBufftmp(33)) / 100
                pRetornoMF2.llImpuestoIGTFFactura = Convert.ToDouble(sBufftmp(34)) / 100
                pRetornoMF2.llBaseIGTFNC = Convert.ToDouble(sBufftmp(35)) / 100
                ' The last index read is 36, so the reply needs at least 37 '*'-separated fields
                ' or the method returns UNKNOWN_ERROR.
                pRetornoMF2.llImpuestoIGTFNC = Convert.ToDouble(sBufftmp(36)) / 100
            End If

        Catch ex As Exception
            lRes = UNKNOWN_ERROR
        End Try
        Return lRes
    End Function
#End Region

#Region "Comandos del reporte informativo"
    ''' <summary>
    ''' Este comando permite consultar la información general del impresor
    ''' </summary>
    Function ObtenerReporteInformativo() As UInt32
        Dim lLength As UInt32
        Dim lRes As UInt32
        ' Upper bound 512, so this buffer holds 513 bytes, the smallest of the four methods.
        Dim pData(512) As Byte
        Dim sBufftmp As String = ""    'Guarda la informacion en caso de encontrarse dos de valores
        Dim iPosicionCaracterLimite As Int32
        'Comando para obtener el reporte informativo
        Try
            NewMessage()
            AddMessageField("Y0", 2)

            ' Passes 3000 to SendSerialMessage, where the other reports pass 2000.
            lRes = SendSerialMessage(3000)      'Se envia el commando
            If lRes <> 0 Then
                Return lRes
            End If

            Do
                lRes = GetCommunicationState()
            Loop Until lRes <> PORT_IDLE

            lRes = GetLastCommError()
            If lRes <> 0 Then
                Return lRes
            End If

            'Obtenemos el resultado de la operacion realizada
            GetResponseField(pData, lLength, 1)

            sBufftmp = System.Text.Encoding.ASCII.GetString(pData)
            sBufftmp = sBufftmp.Trim({Chr(0)})

            If Strings.Len(Strings.Trim(sBufftmp)) > 0 Then
                ' The reply begins with fixed-width text fields whose padding spaces are trimmed:
                ' 10 characters first, then 15 stored in sRif.
                pRetornoMI.sDescriptorOrganismoHacienda = Strings.Trim(Strings.Mid(sBufftmp, 1, 10))
                ' Remove throws when fewer characters remain than it is asked to drop, so a
                ' truncated reply ends in UNKNOWN_ERROR; Mid alone would just return a shorter
                ' string.
                sBufftmp = sBufftmp.Remove(0, 10)
                pRetornoMI.sRif = Strings.Trim(Strings.Mid(sBufftmp, 1, 15))
                sBufftmp = sBufftmp.Remove(0, 15)
                iPosicionCaracterLimite = 0
                ' Three '*'-terminated rates follow, read the same way as in ObtenerReporteMf: Mid
                ' up to the separator, then Remove past it.
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMI.sTasa_1 = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))   'Tasa_Alicuota_Reducida
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMI.sTasa_2 = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))   'Tasa_Alicuota_General
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                iPosicionCaracterLimite = sBufftmp.IndexOf("*")
                pRetornoMI.sTasa_3 = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, iPosicionCaracterLimite))   'Tasa_Alicuota_Adicional
                sBufftmp = sBufftmp.Remove(0, iPosicionCaracterLimite + 1)
                ' After the third rate the layout is fixed-width again: 1 digit of decimals, 10
                ' for the currency description, 3 for its abbreviation, 1 for the tax method, 10
                ' for the serial, 8 for the date and 4 for the time, 37 characters in all.
                pRetornoMI.sNumDecimales = Convert.ToUInt32(Strings.Mid(sBufftmp, 1, 1))
                sBufftmp = sBufftmp.Remove(0, 1)
                pRetornoMI.sDescMoneda = Strings.Trim(Strings.Mid(sBufftmp, 1, 10))
                sBufftmp = sBufftmp.Remove(0, 10)
                pRetornoMI.sAbreviacionMoneda = Strings.Trim(Strings.Mid(sBufftmp, 1, 3))
                sBufftmp = sBufftmp.Remove(0, 3)
                pRetornoMI.sMetodoImpuesto = Strings.Mid(sBufftmp, 1, 1)
                sBufftmp = sBufftmp.Remove(0, 1)
                pRetornoMI.sSerial = Strings.Mid(sBufftmp, 1, 10)
                sBufftmp = sBufftmp.Remove(0, 10)
                pRetornoMI.sFecha = Strings.Mid(sBufftmp, 1, 8)
                sBufftmp = sBufftmp.Remove(0, 8)
                pRetornoMI.sHora = Strings.Mid(sBufftmp, 1, 4)
                sBufftmp = sBufftmp.Remove(0, 4)

                ' Any text after the time is taken as the IGTF part: its first character is
                ' dropped and the rest must be a whole number, or the conversion throws; when
                ' nothing follows, sTasaIGTF is not assigned and keeps its earlier value.
                If Not sBufftmp = "" Then 'La maquina fiscal tiene el IGTF
                    sBufftmp = sBufftmp.Remove(0, 1)
                    pRetornoMI.sTasaIGTF = Convert.ToUInt32(sBufftmp)
                End If

            End If

        Catch ex As Exception
            ' A failure here also leaves any pRetornoMI members already assigned with their new
            ' values.
            lRes = UNKNOWN_ERROR
        End Try
        Return lRes
    End Function

#End Region

End Class
