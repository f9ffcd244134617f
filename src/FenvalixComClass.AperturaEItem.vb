' Opens a fiscal document and registers sale lines on a fiscal printer over a serial link, using
' the class's shared message helpers. Each command in this file follows the same sequence:
' NewMessage starts a frame, AddMessageField appends fields, SendSerialMessage sends it, a poll of
' GetCommunicationState repeats while the state is PORT_IDLE, GetLastCommError gives the result,
' and GetResponseField reads reply fields. AbrirCF first asks the printer for its model and then
' either packs the customer data into the open command or sends a bare open followed by printed
' "V" header lines; AbrirCF2 always takes the second route. Both store the document numbers from
' the reply in the shared pRetornoAbrirFactura. Item prints long descriptions as non-fiscal text
' through TextoNoFiscal and ends with one "N" or "H" item command whose amount width depends on
' the total.
Option Strict Off
Option Explicit On

Partial Public Class FenvalixComClass


    ''' <summary>
    ''' Returns 0 when every command sent succeeded, the first failing status from a send or reply,
    ''' or UNKNOWN_ERROR when an exception is raised inside the Try. sTipo is compared with the
    ''' number 2 under Option Strict Off, so it must hold numeric text, and iCw is the printed line
    ''' width, which must be greater than 14 when the "V" header route is taken.
    ''' </summary>
    Public Function AbrirCF(ByVal sRazonSocial As String, ByVal sRif As String, ByVal sTipo As String, ByVal sNCD As String, ByVal SMaquina As String, ByVal sFecha As String, ByVal sHora As String, Optional ByVal iCw As Integer = 40) As UInt32

        Dim status As UInt32 = 0
        ' Receives reply field 1 of the open command, the "number*number" pair; trailing zero
        ' bytes are trimmed after decoding.
        Dim pszField(19) As Byte
        pszField(0) = 0
        pszField(1) = 0
        pszField(2) = 0
        pszField(3) = 0
        pszField(4) = 0
        pszField(5) = 0
        pszField(6) = 0
        pszField(7) = 0
        pszField(8) = 0
        pszField(9) = 0
        pszField(10) = 0
        pszField(11) = 0
        pszField(12) = 0
        pszField(13) = 0
        pszField(14) = 0
        pszField(15) = 0
        pszField(16) = 0
        pszField(17) = 0
        pszField(18) = 0
        pszField(19) = 0


        Dim sRespuesta As String = ""
        Dim lAnswerLength As UInt32 = 0

        ' Receives the fields of the model query reply; only field 5, the model name, is kept.
        Dim pszAnswerField(256) As Byte

        ' Stays empty when the model query fails or returns an empty field 5, which sends control
        ' to the bare-open branch.
        Dim nombreModeloImpresora As String = ""

        Try
            NewMessage()
            AddMessageField("!", 1)
            status = SendSerialMessage()
            ' A failed send returns at once, before any open command is tried.
            If status <> 0 Then Return status
            Do
                ' The reply is only read once the state leaves PORT_IDLE. GetLastCommError then
                ' gives the outcome of the exchange.
                status = GetCommunicationState()
            Loop While status = PORT_IDLE

            ' When the reply reports an error, no fields are read, the name stays empty and the
            ' bare-open branch runs; this status is then overwritten by the later commands.
            status = GetLastCommError()
            If status = 0 Then
                ' The buffer is cleared after each read, so the decoded text holds field 5's bytes
                ' alone rather than leftovers from a longer earlier field.
                GetResponseField(pszAnswerField, lAnswerLength, 1)
                Array.Clear(pszAnswerField, 0, 256)
                GetResponseField(pszAnswerField, lAnswerLength, 2)
                Array.Clear(pszAnswerField, 0, 256)
                GetResponseField(pszAnswerField, lAnswerLength, 3)
                Array.Clear(pszAnswerField, 0, 256)
                GetResponseField(pszAnswerField, lAnswerLength, 4)
                Array.Clear(pszAnswerField, 0, 256)
                GetResponseField(pszAnswerField, lAnswerLength, 5)
                ' Tests the length left by the last read, which is the one for field 5.
                If lAnswerLength > 0 Then
                    ' Zero bytes are trimmed first, then VB Trim removes spaces, so a padded name
                    ' still matches the list entries below.
                    nombreModeloImpresora = Trim(Text.Encoding.ASCII.GetString(pszAnswerField).Trim(Char.MinValue))
                End If
            End If

            ' For these models the customer data travels inside the open command itself, separated
            ' by FS, and no "V" header lines are printed; any other name, including an empty one,
            ' takes the Else branch.
            If nombreModeloImpresora = "ISC-880" Or nombreModeloImpresora = "ISC-1120FP" Or nombreModeloImpresora = "CT-S310IIFP" Or nombreModeloImpresora = "CT-S651FP" Or nombreModeloImpresora = "GSX-190FP" Or nombreModeloImpresora = "CMP-30BFP" Or nombreModeloImpresora = "DFM-542" Or nombreModeloImpresora = "FENVALIX-280" Or nombreModeloImpresora = "FENVALIX-300FP" Or nombreModeloImpresora = "FENVALIX-580" Or nombreModeloImpresora = "STAR-650FP" Or nombreModeloImpresora = "APT-260FP" Or nombreModeloImpresora = "6145-1TNFP" Or nombreModeloImpresora = "AN801-FP" Then

                ' Every type sends "L", "&", the first character of sTipo, then FS-separated name
                ' and Rif; type 2 also appends sFecha, sNCD and SMaquina in that order.
                If sTipo <> 2 Then
                    NewMessage()
                    Dim sCaracter As String = "L"
                    AddMessageField(sCaracter, 1)
                    sCaracter = "&"
                    AddMessageField(sCaracter, 1)
                    sCaracter = Left(sTipo, 1)
                    AddMessageField(sCaracter, 1)
                    sCaracter = FS
                    AddMessageField(sCaracter, 1)
                    AddMessageField(sRazonSocial, sRazonSocial.Length)
                    sCaracter = FS
                    AddMessageField(sCaracter, 1)
                    AddMessageField(sRif, sRif.Length)
                Else
                    NewMessage()
                    Dim sCaracter As String = "L"
                    AddMessageField(sCaracter, 1)
                    sCaracter = "&"
                    AddMessageField(sCaracter, 1)
                    sCaracter = Left(sTipo, 1)
                    AddMessageField(sCaracter, 1)
                    sCaracter = FS
                    AddMessageField(sCaracter, 1)
                    AddMessageField(sRazonSocial, sRazonSocial.Length)
                    sCaracter = FS
                    AddMessageField(sCaracter, 1)
                    AddMessageField(sRif, sRif.Length)
                    sCaracter = FS
                    AddMessageField(sCaracter, 1)
                    AddMessageField(sFecha, sFecha.Length)
                    sCaracter = FS
                    AddMessageField(sCaracter, 1)
                    AddMessageField(sNCD, sNCD.Length)
                    sCaracter = FS
                    AddMessageField(sCaracter, 1)
                    AddMessageField(SMaquina, SMaquina.Length)

                End If
                ' Passes 6000 to SendSerialMessage, larger than the 4000 used for the single text
                ' lines.
                status = SendSerialMessage(6000)
                If status <> 0 Then Return status
                Do
                    status = GetCommunicationState()
                Loop While status = PORT_IDLE

                status = GetLastCommError()
                If status <> 0 Then

                    Return status
                End If

                GetResponseField(pszField, lAnswerLength, 1)
                sRespuesta = System.Text.Encoding.ASCII.GetString(pszField).Trim(Char.MinValue)
                ' For a reply of "1234*56", splitPosition is 4, Left gives "1234" for
                ' uiNumeroFactura and Right(7 - 4 - 1 = 2) gives "56" for uiUltNumeroCancelado.
                ' With no "*" or a leading "*", pRetornoAbrirFactura keeps its earlier values;
                ' non-digit text around the "*" makes Convert throw, and the call returns
                ' UNKNOWN_ERROR after the document was opened.
                Dim splitPosition As Integer = sRespuesta.IndexOf("*")
                If (splitPosition > 0) Then
                    pRetornoAbrirFactura.uiNumeroFactura = System.Convert.ToUInt32(Left(sRespuesta, splitPosition))
                    pRetornoAbrirFactura.uiUltNumeroCancelado = System.Convert.ToUInt32(Right(sRespuesta, (sRespuesta.Length - splitPosition - 1)))
                End If

            Else
                ' The bare open carries only "L", "&" and the type character; the customer data
                ' follows as separate printed lines.
                NewMessage()
                Dim sCaracter As String = "L"
                AddMessageField(sCaracter, 1)
                sCaracter = "&"
                AddMessageField(sCaracter, 1)
                sCaracter = Left(sTipo, 1)
                AddMessageField(sCaracter, 1)

                status = SendSerialMessage(6000)
                If status <> 0 Then Return status
                Do
                    status = GetCommunicationState()
                Loop While status = PORT_IDLE

                status = GetLastCommError()
                If status <> 0 Then Return status
                If status = 0 Then
                    GetResponseField(pszField, lAnswerLength, 1)
                    sRespuesta = System.Text.Encoding.ASCII.GetString(pszField).Trim(Char.MinValue)
                    Dim splitPosition As Integer = sRespuesta.IndexOf("*")
                    If (splitPosition > 0) Then
                        pRetornoAbrirFactura.uiNumeroFactura = System.Convert.ToUInt32(Left(sRespuesta, splitPosition))
                        pRetornoAbrirFactura.uiUltNumeroCancelado = System.Convert.ToUInt32(Right(sRespuesta, (sRespuesta.Length - splitPosition - 1)))
                    End If
                End If

                ' This is the number of "V" lines for the name, counting the 14-character "Razon
                ' Social: " prefix. For example, a 30-character name with iCw 40 gives
                ' (44 - 1) \ 40 + 1 = 2 lines: prefix plus 26 characters, then the last 4 characters.
                Dim nlineasRazonSocial As Integer = 14 + sRazonSocial.Length
                ' A name that exactly fills the first line, 26 characters at iCw 40, gives 40 here
                ' and a single line.
                If nlineasRazonSocial = iCw Then
                    nlineasRazonSocial = 1
                Else
                    ' Integer division rounds down, so adding one gives the ceiling. An empty name
                    ' gives (13 \ 40) + 1 = 1, a prefix-only line. An iCw of 0 raises a division
                    ' error here, and a value below 14 makes Left throw at the first line; both
                    ' end as UNKNOWN_ERROR.
                    nlineasRazonSocial = (nlineasRazonSocial - 1) \ iCw
                    nlineasRazonSocial = nlineasRazonSocial + 1
                End If
                Dim i As Integer
                For i = 1 To nlineasRazonSocial
                    NewMessage()
                    sCaracter = "V"
                    AddMessageField(sCaracter, 1)
                    If i = 1 Then
                        ' The first line holds the 14-character prefix plus up to iCw - 14 name
                        ' characters, and the length passed is the length of the text built.
                        sCaracter = "Razon Social: " + Left(sRazonSocial, (iCw - 14))
                        AddMessageField(sCaracter, ((Left(sRazonSocial, (iCw - 14)).Length) + 14))
                        If sRazonSocial.Length > (iCw - 14) Then
                            ' Printed characters are removed from the local copy, which does not
                            ' affect the caller's string since it is passed ByVal. Nothing is
                            ' removed once the remainder fits, which happens only on the last
                            ' line.
                            sRazonSocial = sRazonSocial.Remove(0, (iCw - 14))
                        End If
                    Else
                        ' Later lines take up to iCw characters of what remains.
                        sCaracter = Left(sRazonSocial, iCw)
                        AddMessageField(sCaracter, (Left(sRazonSocial, iCw).Length))
                        If sRazonSocial.Length > iCw Then
                            sRazonSocial = sRazonSocial.Remove(0, iCw)
                        End If
                    End If

                    status = SendSerialMessage(4000)
                    ' Exit For keeps the failing status, so the check after the loop skips the
                    ' remaining header lines and that status is returned.
                    If status <> 0 Then Exit For
                    Do
                        status = GetCommunicationState()
                    Loop While status = PORT_IDLE

                    status = GetLastCommError()
                    If status <> 0 Then Exit For
                Next i

                If status = 0 Then
                    NewMessage()
                    sCaracter = "V"
                    AddMessageField(sCaracter, 1)
                    ' The length is the Rif length plus 8 for "CI/Rif: ".
                    sCaracter = "CI/Rif: " + sRif
                    AddMessageField(sCaracter, sRif.Length + 8)
                    status = SendSerialMessage(4000)
                    If status <> 0 Then Return status
                    Do
                        status = GetCommunicationState()
                    Loop While status = PORT_IDLE

                    ' For type 2 this result gates the next line; each later line of the
                    ' original-document block is sent only if the previous one succeeded.
                    status = GetLastCommError()
                    If sTipo = 2 Then
                        If status = 0 Then
                            NewMessage()
                            sCaracter = "V"
                            AddMessageField(sCaracter, 1)
                            sCaracter = "Datos del Documento Original:"
                            ' 29 is the length of the heading text.
                            AddMessageField(sCaracter, 29)
                            status = SendSerialMessage(4000)
                            If status <> 0 Then Return status
                            Do
                                status = GetCommunicationState()
                            Loop While status = PORT_IDLE

                            status = GetLastCommError()
                            If status = 0 Then
                                NewMessage()
                                sCaracter = "V"
                                AddMessageField(sCaracter, 1)
                                sCaracter = "Numero: " + sNCD
                                ' 8 is the length of "Numero: ".
                                AddMessageField(sCaracter, sNCD.Length + 8)
                                status = SendSerialMessage(4000)
                                If status <> 0 Then Return status
                                Do
                                    status = GetCommunicationState()
                                Loop While status = PORT_IDLE

                                status = GetLastCommError()
                                If status = 0 Then
                                    NewMessage()
                                    sCaracter = "V"
                                    AddMessageField(sCaracter, 1)
                                    sCaracter = "Fecha: " + sFecha
                                    ' 7 is the length of "Fecha: ".
                                    AddMessageField(sCaracter, sFecha.Length + 7)
                                    status = SendSerialMessage(4000)
                                    If status <> 0 Then Return status
                                    Do
                                        status = GetCommunicationState()
                                    Loop While status = PORT_IDLE

                                    status = GetLastCommError()
                                    If status = 0 Then
                                        NewMessage()
                                        sCaracter = "V"
                                        AddMessageField(sCaracter, 1)
                                        sCaracter = "Serial Fiscal: " + SMaquina
                                        ' 15 is the length of "Serial Fiscal: ".
                                        AddMessageField(sCaracter, SMaquina.Length + 15)
                                        status = SendSerialMessage(4000)
                                        If status <> 0 Then Return status
                                        Do
                                            status = GetCommunicationState()
                                        Loop While status = PORT_IDLE

                                        status = GetLastCommError()
                                        If status = 0 Then
                                            NewMessage()
                                            sCaracter = "V"
                                            AddMessageField(sCaracter, 1)
                                            sCaracter = "----------------------------------------------------------------------"
                                            ' The length passed is iCw, so the separator matches
                                            ' the line width used for the name.
                                            AddMessageField(sCaracter, iCw)
                                            status = SendSerialMessage(4000)
                                            If status <> 0 Then Return status
                                            Do
                                                status = GetCommunicationState()
                                            Loop While status = PORT_IDLE

                                            status = GetLastCommError()
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Types other than 2 print the separator directly after the CI/Rif line.
                        NewMessage()
                        sCaracter = "V"
                        AddMessageField(sCaracter, 1)
                        sCaracter = "----------------------------------------------------------------------"
                        AddMessageField(sCaracter, iCw)
                        status = SendSerialMessage(4000)
                        If status <> 0 Then Return status
                        Do
                            status = GetCommunicationState()
                        Loop While status = PORT_IDLE

                        status = GetLastCommError()
                    End If
                End If

            End If
        Catch ex As Exception
            ' Commands already sent before the exception stay sent; only the returned status
            ' changes.
            status = UNKNOWN_ERROR
        End Try
        Return status
    End Function


    ''' <summary>
    ''' Follows the same steps as AbrirCF's bare-open branch without asking for the model first:
    ''' open with the type only, store the numbers from the reply, then print the name, Rif,
    ''' original-document block for type 2 and separator as "V" lines. The return values and the
    ''' rules for sTipo and iCw are the same as in AbrirCF.
    ''' </summary>
    Public Function AbrirCF2(ByVal sRazonSocial As String, ByVal sRif As String, ByVal sTipo As String, ByVal sNCD As String, ByVal SMaquina As String, ByVal sFecha As String, ByVal sHora As String, Optional ByVal iCw As Integer = 40) As UInt32

        Dim status As UInt32 = 0
        Dim pszField(19) As Byte
        pszField(0) = 0
        pszField(1) = 0
        pszField(2) = 0
        pszField(3) = 0
        pszField(4) = 0
        pszField(5) = 0
        pszField(6) = 0
        pszField(7) = 0
        pszField(8) = 0
        pszField(9) = 0
        pszField(10) = 0
        pszField(11) = 0
        pszField(12) = 0
        pszField(13) = 0
        pszField(14) = 0
        pszField(15) = 0
        pszField(16) = 0
        pszField(17) = 0
        pszField(18) = 0
        pszField(19) = 0


        Dim sRespuesta As String = ""
        Dim lAnswerLength As UInt32 = 0

        Try
            NewMessage()
            Dim sCaracter As String = "L"
            AddMessageField(sCaracter, 1)
            sCaracter = "&"
            AddMessageField(sCaracter, 1)

            sCaracter = Left(sTipo, 1)
            AddMessageField(sCaracter, 1)
            ' Passes 6000 to SendSerialMessage, larger than the 4000 used for the text lines that
            ' follow.
            status = SendSerialMessage(6000)
            If status <> 0 Then Return status
            Do
                status = GetCommunicationState()
            Loop While status = PORT_IDLE

            status = GetLastCommError()
            ' A refused open is returned as is, and no header lines are sent.
            If status <> 0 Then Return status
            If status = 0 Then
                ' Parses "number*number" the same way as AbrirCF; without a "*" past position 0,
                ' pRetornoAbrirFactura is left unchanged.
                GetResponseField(pszField, lAnswerLength, 1)
                sRespuesta = System.Text.Encoding.ASCII.GetString(pszField).Trim(Char.MinValue)
                Dim splitPosition As Integer = sRespuesta.IndexOf("*")
                If (splitPosition > 0) Then
                    pRetornoAbrirFactura.uiNumeroFactura = System.Convert.ToUInt32(Left(sRespuesta, splitPosition))
                    pRetornoAbrirFactura.uiUltNumeroCancelado = System.Convert.ToUInt32(Right(sRespuesta, (sRespuesta.Length - splitPosition - 1)))
                End If
            End If

            ' Same wrapping as AbrirCF: the first line carries the 14-character prefix and iCw -
            ' 14 name characters, and later lines carry iCw characters each.
            Dim nlineasRazonSocial As Integer = 14 + sRazonSocial.Length
            If nlineasRazonSocial = iCw Then
                nlineasRazonSocial = 1
            Else
                nlineasRazonSocial = (nlineasRazonSocial - 1) \ iCw
                nlineasRazonSocial = nlineasRazonSocial + 1
            End If
            Dim i As Integer
            For i = 1 To nlineasRazonSocial
                NewMessage()
                sCaracter = "V"
                AddMessageField(sCaracter, 1)
                If i = 1 Then
                    sCaracter = "Razon Social: " + Left(sRazonSocial, (iCw - 14))
                    AddMessageField(sCaracter, ((Left(sRazonSocial, (iCw - 14)).Length) + 14))
                    If sRazonSocial.Length > (iCw - 14) Then
                        sRazonSocial = sRazonSocial.Remove(0, (iCw - 14))
                    End If
                Else
                    sCaracter = Left(sRazonSocial, iCw)
                    AddMessageField(sCaracter, (Left(sRazonSocial, iCw).Length))
                    If sRazonSocial.Length > iCw Then
                        sRazonSocial = sRazonSocial.Remove(0, iCw)
                    End If
                End If

                status = SendSerialMessage(4000)
                ' Exit For keeps the failing status, so the check after the loop skips the
                ' remaining header lines.
                If status <> 0 Then Exit For
                Do
                    status = GetCommunicationState()
                Loop While status = PORT_IDLE

                status = GetLastCommError()
                If status <> 0 Then Exit For
            Next i

            If status = 0 Then
                NewMessage()
                sCaracter = "V"
                AddMessageField(sCaracter, 1)
                sCaracter = "CI/Rif: " + sRif
                AddMessageField(sCaracter, sRif.Length + 8)
                status = SendSerialMessage(4000)
                If status <> 0 Then Return status
                Do
                    status = GetCommunicationState()
                Loop While status = PORT_IDLE

                status = GetLastCommError()
                ' The original-document block prints heading, number, date, fiscal serial and
                ' separator, stopping at the first failure; the status returned is that failure or
                ' the separator's result.
                If sTipo = 2 Then
                    If status = 0 Then
                        NewMessage()
                        sCaracter = "V"
                        AddMessageField(sCaracter, 1)
                        sCaracter = "Datos del Documento Original:"
                        AddMessageField(sCaracter, 29)
                        status = SendSerialMessage(4000)
                        If status <> 0 Then Return status
                        Do
                            status = GetCommunicationState()
                        Loop While status = PORT_IDLE

                        status = GetLastCommError()
                        If status = 0 Then
                            NewMessage()
                            sCaracter = "V"
                            AddMessageField(sCaracter, 1)
                            sCaracter = "Numero: " + sNCD
                            AddMessageField(sCaracter, sNCD.Length + 8)
                            status = SendSerialMessage(4000)
                            If status <> 0 Then Return status
                            Do
                                status = GetCommunicationState()
                            Loop While status = PORT_IDLE

                            status = GetLastCommError()
                            If status = 0 Then
                                NewMessage()
                                sCaracter = "V"
                                AddMessageField(sCaracter, 1)
                                sCaracter = "Fecha: " + sFecha
                                AddMessageField(sCaracter, sFecha.Length + 7)
                                status = SendSerialMessage(4000)
                                If status <> 0 Then Return status
                                Do
                                    status = GetCommunicationState()
                                Loop While status = PORT_IDLE

                                status = GetLastCommError()
                                If status = 0 Then
                                    NewMessage()
                                    sCaracter = "V"
                                    AddMessageField(sCaracter, 1)
                                    sCaracter = "Serial Fiscal: " + SMaquina
                                    AddMessageField(sCaracter, SMaquina.Length + 15)
                                    status = SendSerialMessage(4000)
                                    If status <> 0 Then Return status
                                    Do
                                        status = GetCommunicationState()
                                    Loop While status = PORT_IDLE

                                    status = GetLastCommError()
                                    If status = 0 Then
                                        NewMessage()
                                        sCaracter = "V"
                                        AddMessageField(sCaracter, 1)
                                        sCaracter = "----------------------------------------------------------------------"
                                        AddMessageField(sCaracter, iCw)
                                        status = SendSerialMessage(4000)
                                        If status <> 0 Then Return status
                                        Do
                                            status = GetCommunicationState()
                                        Loop While status = PORT_IDLE

                                        status = GetLastCommError()
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Commands already sent before the exception stay sent.
            status = UNKNOWN_ERROR
        End Try
        Return status
    End Function


    ''' <summary>
    ''' sCantidad holds quantity digits in thousandths and sPrecio holds price digits in hundredths;
    ''' only the first characters of sTipo and sImpuesto are sent. Returns the status of the final
    ''' item command, the first failing status, or UNKNOWN_ERROR.
    ''' </summary>
    Public Function Item(ByVal sDescripcion As String, ByVal sCantidad As String, ByVal sPrecio As String, ByVal sImpuesto As String, ByVal sTipo As String, Optional ByVal iCW As Integer = 40) As UInt32
        Dim status As UInt32 = 0
        Dim total As Decimal = 0D
        Dim DescItem As String = ""
        Dim AmtItem As String = ""
        Dim newQty As Decimal = 0D
        Dim newPrice As Decimal = 0D

        ' Leading zeros are stripped and an empty result becomes "0", so "000" becomes "0". These
        ' lines run before the Try, so an exception here reaches the caller instead of becoming
        ' UNKNOWN_ERROR.
        sPrecio = sPrecio.TrimStart("0"c)
        sCantidad = sCantidad.TrimStart("0"c)

        If sPrecio = "" Then
            sPrecio = "0"
        End If
        If sCantidad = "" Then
            sCantidad = "0"
        End If

        Try
            ' The total is in hundredths: sCantidad "1500" and sPrecio "250" give 1.5 × 250 = 375.
            ' Rounding is away from zero, so "1500" × "1" gives 1.5 and becomes 2. A non-numeric
            ' string makes CDec throw, which returns UNKNOWN_ERROR.
            total = CDec(sCantidad) / 1000D * CDec(sPrecio)
            total = Math.Round(total, 0, MidpointRounding.AwayFromZero)

            ' With the same input, newQty is 1.500 and newPrice is 2.50, printed as
            ' "1.500x2.50". ToString uses the current culture's decimal separator.
            newQty = CDec(sCantidad) / 1000D
            newPrice = CDec(sPrecio) / 100D

            ' i counts down from Count - 1, so it reaches 0 on the last piece from
            ' SplitStringByLength.
            Dim splitList As List(Of String) = SplitStringByLength(sDescripcion, iCW)
            Dim i As Integer = splitList.Count - 1
            ' Every piece but the last is printed as non-fiscal text at the end of the loop body.
            ' The last piece leads to the item command, and both of its branches return from
            ' inside the loop. If the list is empty, no item command is sent and 0 is returned.
            For Each part As String In splitList
                If (i = 0) Then
                    ' Only a quantity of exactly 1 ("1000") puts description text into the
                    ' command's 20-character field; other quantities print the whole last piece as
                    ' text and use "quantity x price" as the field.
                    If (newQty = 1D) Then
                        ' The last piece is split again to fit the 20-character field: earlier
                        ' parts go out as text, and the final part becomes the item description.
                        Dim lst As List(Of String) = SplitStringByLength(part, 20)
                        Dim j As Integer = lst.Count - 1
                        For Each p As String In lst
                            If (j = 0) Then
                                ' Totals of more than 10 digits use "H" with a 12-digit amount;
                                ' for example, 12345678901 is sent as "012345678901". Smaller
                                ' totals use "N" with a 10-digit amount, so 375 is sent as
                                ' "0000000375".
                                If (total > 9999999999D) Then
                                    DescItem = p
                                    DescItem = DescItem.PadRight(20)
                                    ' With a quantity of 1, the total equals the price value, so
                                    ' the price digits are sent directly, zero-padded.
                                    AmtItem = sPrecio.PadLeft(12, "0"c)
                                    NewMessage()
                                    Dim sCaracter As String = "H"
                                    AddMessageField(sCaracter, 1)
                                    sCaracter = Left(sTipo, 1)
                                    AddMessageField(sCaracter, 1)
                                    AddMessageField(DescItem, 20)
                                    AddMessageField(AmtItem, 12)
                                    sCaracter = Left(sImpuesto, 1)
                                    AddMessageField(sCaracter, 1)
                                Else
                                    DescItem = p
                                    DescItem = DescItem.PadRight(20)
                                    AmtItem = sPrecio.PadLeft(10, "0"c)
                                    NewMessage()
                                    Dim sCaracter As String = "N"
                                    AddMessageField(sCaracter, 1)
                                    sCaracter = Left(sTipo, 1)
                                    AddMessageField(sCaracter, 1)
                                    AddMessageField(DescItem, 20)
                                    AddMessageField(AmtItem, 10)
                                    sCaracter = Left(sImpuesto, 1)
                                    AddMessageField(sCaracter, 1)
                                End If

                                status = SendSerialMessage(4000)
                                If status <> 0 Then Return status
                                Do
                                    status = GetCommunicationState()
                                Loop While status = PORT_IDLE

                                status = GetLastCommError()
                                ' Returns after the single item command, which ends the loop.
                                Return status
                            Else
                                ' Parts before the last are printed as text, and the first failure
                                ' is returned.
                                status = TextoNoFiscal(p)
                                If status <> 0 Then
                                    Return status
                                End If
                            End If
                            j = j - 1
                        Next p
                    Else
                        ' The whole last piece is printed as text before the item line.
                        status = TextoNoFiscal(part)
                        If status <> 0 Then
                            Return status
                        End If
                        If (total > 9999999999D) Then
                            ' Gives "1.500x2.50" for the example input, padded to 20 characters.
                            DescItem = newQty.ToString("F3") & "x" & newPrice.ToString("F2")
                            DescItem = DescItem.PadRight(20)
                            ' After rounding to 0 decimals, the total has no fractional part, so
                            ' ToString gives digits only, such as "375".
                            AmtItem = total.ToString.PadLeft(12, "0"c)
                            NewMessage()
                            Dim sCaracter As String = "H"
                            AddMessageField(sCaracter, 1)
                            sCaracter = Left(sTipo, 1)
                            AddMessageField(sCaracter, 1)
                            AddMessageField(DescItem, 20)
                            AddMessageField(AmtItem, 12)
                            sCaracter = Left(sImpuesto, 1)
                            AddMessageField(sCaracter, 1)
                        Else
                            DescItem = newQty.ToString("F3") & "x" & newPrice.ToString("F2")
                            DescItem = DescItem.PadRight(20)
                            AmtItem = total.ToString.PadLeft(10, "0"c)
                            NewMessage()
                            Dim sCaracter As String = "N"
                            AddMessageField(sCaracter, 1)
                            sCaracter = Left(sTipo, 1)
                            AddMessageField(sCaracter, 1)
                            AddMessageField(DescItem, 20)
                            AddMessageField(AmtItem, 10)
                            sCaracter = Left(sImpuesto, 1)
                            AddMessageField(sCaracter, 1)
                        End If

                        status = SendSerialMessage(4000)
                        If status <> 0 Then Return status
                        Do
                            status = GetCommunicationState()
                        Loop While status = PORT_IDLE

                        status = GetLastCommError()
                        Return status
                    End If
                End If
                ' Reached for pieces other than the last, which are printed as non-fiscal text.
                status = TextoNoFiscal(part)
                If status <> 0 Then
                    Return status
                End If
                i = i - 1
            Next part

        Catch ex As Exception
            ' Text lines already printed stay printed; only the returned status changes.
            status = UNKNOWN_ERROR
        End Try
        Return status

    End Function

End Class
