' Formats caller values into fixed-width fields and sends each as one command message over the
' class's serial link. Every sending method follows the same order. NewMessage starts a message,
' AddMessageField appends a command code and then its fields, and SendSerialMessage sends it. A
' loop then polls GetCommunicationState until it leaves PORT_IDLE, and GetLastCommError supplies
' the code returned to the caller. ObtenerTasaDivisa also parses a response field into
' pRetornoTasaDivisa. ObtenerTextoNoFiscalEnriquecido only builds a string and sends nothing.
Imports System
Imports System.Text

Partial Public Class FenvalixComClass


    ''' <summary>
    ''' Sends command "\" with a 20-character description, four 12-digit amounts and, only when
    ''' sMontoP is non-empty, a fifth 12-digit amount.
    ''' </summary>
    Public Function DescuentoCF(ByVal sDescripcion As String, ByVal sMontoE As String, sMontoG As String, sMontoR As String, sMontoA As String, Optional ByVal sMontoP As String = "") As UInt32
        ' Leading zeros are stripped first so that the PadLeft calls below rebuild each amount
        ' from its significant digits: "000150" becomes "150" and then "000000000150".
        sMontoE = sMontoE.TrimStart("0")
        sMontoG = sMontoG.TrimStart("0")
        sMontoR = sMontoR.TrimStart("0")
        sMontoA = sMontoA.TrimStart("0")
        ' An sMontoP made only of zeros trims to an empty string, so the checks below treat it
        ' like an omitted amount and send no fifth field.
        sMontoP = sMontoP.TrimStart("0")

        ' The description always leaves here exactly 20 characters long, cut on the right or
        ' padded with spaces, to match the 20-wide field.
        If sDescripcion.Length > 20 Then
            sDescripcion = Left(sDescripcion, 20)

        ElseIf sDescripcion.Length < 20 Then
            sDescripcion = sDescripcion.PadRight(20)
        End If

        ' An empty or all-zero amount becomes twelve zeros.
        sMontoE = sMontoE.PadLeft(12, "0")
        sMontoG = sMontoG.PadLeft(12, "0")
        sMontoR = sMontoR.PadLeft(12, "0")
        sMontoA = sMontoA.PadLeft(12, "0")
        If sMontoP <> "" Then
            sMontoP = sMontoP.PadLeft(12, "0")
        End If


        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("\", 1)
            AddMessageField(sDescripcion, 20)
            AddMessageField(sMontoE, 12)
            AddMessageField(sMontoG, 12)
            AddMessageField(sMontoR, 12)
            AddMessageField(sMontoA, 12)
            If sMontoP <> "" Then
                AddMessageField(sMontoP, 12)
            End If

            lResult = SendSerialMessage(4000)
            ' A nonzero result from SendSerialMessage is returned at once, which skips the polling
            ' loop and GetLastCommError.
            If lResult Then Return lResult


            ' This loop waits while the state is PORT_IDLE and has no count or timeout of its own.
            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            ' The caller receives the code from GetLastCommError, not the last polled state.
            lResult = GetLastCommError()


        Catch ex As Exception
            ' Any exception raised while building or sending is reported as UNKNOWN_ERROR instead
            ' of being thrown.
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult

    End Function

    ''' <summary>
    ''' Same field layout and flow as DescuentoCF but with command "~", and leading zeros are not
    ''' stripped first. "0150" still pads to "000000000150", but an sMontoP of "0" is non-empty, so
    ''' it is sent as twelve zeros instead of being omitted.
    ''' </summary>
    Public Function RecargoCF(ByVal sDescripcion As String, ByVal sMontoE As String, sMontoG As String, sMontoR As String, sMontoA As String, Optional ByVal sMontoP As String = "") As UInt32
        If sDescripcion.Length > 20 Then
            sDescripcion = Left(sDescripcion, 20)

        ElseIf sDescripcion.Length < 20 Then
            sDescripcion = sDescripcion.PadRight(20)
        End If

        sMontoE = sMontoE.PadLeft(12, "0")
        sMontoG = sMontoG.PadLeft(12, "0")
        sMontoR = sMontoR.PadLeft(12, "0")
        sMontoA = sMontoA.PadLeft(12, "0")
        If sMontoP <> "" Then
            sMontoP = sMontoP.PadLeft(12, "0")
        End If


        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("~", 1)
            AddMessageField(sDescripcion, 20)
            AddMessageField(sMontoE, 12)
            AddMessageField(sMontoG, 12)
            AddMessageField(sMontoR, 12)
            AddMessageField(sMontoA, 12)
            If sMontoP <> "" Then
                AddMessageField(sMontoP, 12)
            End If


            lResult = SendSerialMessage(4000)
            If lResult Then Return lResult


            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()


        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult

    End Function

    ''' <summary>
    ''' Sends a payment as command "P" with a 12-digit amount, or as command "a" with a 14-digit
    ''' amount when the significant digits exceed 12, after the type character and a 20-character
    ''' description.
    ''' </summary>
    Public Function PagoCF(ByVal sMontoPago As String, ByVal sDescripcionPago As String, ByVal sTipo As Integer) As UInt16

        sMontoPago = sMontoPago.TrimStart("0")
        If sDescripcionPago.Length > 20 Then
            sDescripcionPago = Left(sDescripcionPago, 20)

        ElseIf sDescripcionPago.Length < 20 Then
            sDescripcionPago = sDescripcionPago.PadRight(20)
        End If
        ' After stripping leading zeros, "500" pads to "000000000500". A 13-digit value gains one
        ' leading zero to reach 14. A value of 14 digits or more is left unchanged.
        If sMontoPago.Length > 12 Then
            sMontoPago = sMontoPago.PadLeft(14, "0")
        Else
            sMontoPago = sMontoPago.PadLeft(12, "0")
        End If

        Dim lRes As UInt32
        Try
            NewMessage()
            Dim lResult As UInt32

            ' The command is chosen by the final length. Only an amount that is exactly 14
            ' characters takes the "a" branch; an amount longer than 14 falls to the "P" branch
            ' with a 12-wide field.
            If sMontoPago.Length = 14 Then
                'Si entonces envio el pago con 2 decimales
                AddMessageField("a", 1)
                ' Left converts the Integer to text and keeps its first character, so 3 sends "3"
                ' and 12 sends "1".
                AddMessageField(Left(sTipo, 1), 1)
                AddMessageField(sDescripcionPago, 20)
                AddMessageField(sMontoPago, 14)
            Else
                AddMessageField("P", 1)
                AddMessageField(Left(sTipo, 1), 1)
                AddMessageField(sDescripcionPago, 20)
                AddMessageField(sMontoPago, 12)
            End If
            lResult = SendSerialMessage(3000)
            If lResult Then
                Return lResult
            End If
            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lRes = GetLastCommError()

        Catch ex As Exception
            lRes = UNKNOWN_ERROR
        End Try
        Return lRes
    End Function


    'metodo para la venta de divisas

    Public Function PagoDivisaCF(ByVal sMontoPago As String, ByVal sDescripcionPago As String, ByVal sTipo As Integer) As UInt16

        ' Unlike PagoCF, the amount always goes out 14 wide under the single command byte
        ' Chr(149). After the leading zeros are stripped, a longer value keeps its rightmost 14
        ' digits and a shorter one is zero-padded: "00123" becomes "00000000000123".
        sMontoPago = sMontoPago.TrimStart("0")
        If sDescripcionPago.Length > 20 Then
            sDescripcionPago = Left(sDescripcionPago, 20)

        ElseIf sDescripcionPago.Length < 20 Then
            sDescripcionPago = sDescripcionPago.PadRight(20)
        End If
        If sMontoPago.Length > 14 Then
            sMontoPago = Right(sMontoPago, 14)
        Else
            sMontoPago = sMontoPago.PadLeft(14, "0")
        End If

        Dim lRes As UInt32
        Try
            NewMessage()
            Dim lResult As UInt32
            AddMessageField(Chr(149), 1)
            AddMessageField(Left(sTipo, 1), 1)
            AddMessageField(sDescripcionPago, 20)
            AddMessageField(sMontoPago, 14)

            lResult = SendSerialMessage(3000)
            If lResult Then
                Return lResult
            End If
            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lRes = GetLastCommError()

        Catch ex As Exception
            lRes = UNKNOWN_ERROR
        End Try
        Return lRes
    End Function
    ''' <summary>
    ''' Sends command byte Chr(148) with no fields. When no error is reported, it reads response
    ''' field 1 and stores it, divided by 100, in pRetornoTasaDivisa.llTasaDivisa.
    ''' </summary>
    Public Function ObtenerTasaDivisa() As UInt32

        Dim lResult As UInt32
        Dim iLen As Integer

        ' Declared with upper bound 16, so the buffer holds 17 bytes. Bytes the response does not
        ' fill stay zero and are trimmed off as null characters below.
        Dim pDatPos(16) As Byte

        iLen = 0

        Try

            NewMessage()

            AddMessageField(Chr(148), 1)

            ' SendSerialMessage is called here with no argument, unlike every other command in
            ' this file.
            lResult = SendSerialMessage()
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()
            ' The rate is parsed only when GetLastCommError returns 0. Otherwise
            ' pRetornoTasaDivisa keeps whatever value it held before.
            If lResult = 0 Then

                GetResponseField(pDatPos, iLen, 1)
                pRetornoTasaDivisa.llTasaDivisa = Convert.ToDouble(Trim(Text.Encoding.ASCII.GetString(pDatPos).Trim(CChar(vbNullChar)))) / 100

            End If

        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try

        Return lResult

    End Function
    ''' <summary>
    ''' Sends command byte Chr(147) with the rate as exactly 9 characters. Longer input keeps its
    ''' rightmost 9 characters and shorter input is zero-padded, so "3650" becomes "000003650". No
    ''' leading zeros are stripped and any other characters are passed through unchanged.
    ''' </summary>
    Public Function EstablecerTasaDivisa(ByVal tasa As String) As UInt16

        If tasa.Length > 9 Then
            tasa = Right(tasa, 9)
        Else
            tasa = tasa.PadLeft(9, "0")
        End If

        Dim lResult As UInt16

        Try

            NewMessage()

            AddMessageField(Chr(147), 1)

            AddMessageField(tasa, 9)

            lResult = SendSerialMessage(3000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()


        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try

        Return lResult

    End Function

#Region "Comandos de inicializacion"

    ''' <summary>
    ''' Sends the one-character command "Q" with no fields.
    ''' </summary>
    Public Function Cancelar() As UInt32

        Dim lResult As UInt32
        Try

            NewMessage()
            AddMessageField("Q", 1)

            lResult = SendSerialMessage(6000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult

    End Function

    ''' <summary>
    ''' Sends "M" alone. Cerrar2 sends the same command followed by four trailer slots.
    ''' </summary>
    Public Function Cerrar() As UInt32
        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("M", 1)
            lResult = SendSerialMessage(45000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()
        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Each non-empty trailer is sent at its own full length, with no padding or truncation. For
    ''' example, trailers "A", "", "", "B" produce M, FS, A, FS, FS, FS, B.
    ''' </summary>
    Public Function Cerrar2(ByVal sExtraTrailer1 As String, ByVal sExtraTrailer2 As String, ByVal sExtraTrailer3 As String, ByVal sExtraTrailer4 As String, Optional iCw As Integer = 48) As UInt32

        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("M", 1)
            ' All four FS separators are always sent. An empty trailer still holds its
            ' position, so trailer 3 stays third even when 1 and 2 are empty.
            AddMessageField(FS, 1)

            If sExtraTrailer1.Length > 0 Then
                AddMessageField(sExtraTrailer1, sExtraTrailer1.Length)
            End If
            AddMessageField(FS, 1)
            If sExtraTrailer2.Length > 0 Then
                AddMessageField(sExtraTrailer2, sExtraTrailer2.Length)
            End If
            AddMessageField(FS, 1)
            If sExtraTrailer3.Length > 0 Then
                AddMessageField(sExtraTrailer3, sExtraTrailer3.Length)
            End If
            AddMessageField(FS, 1)
            If sExtraTrailer4.Length > 0 Then
                AddMessageField(sExtraTrailer4, sExtraTrailer4.Length)
            End If
            lResult = SendSerialMessage(45000)
            If lResult Then
                Return lResult
            End If
            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR
        End Try

        Return lResult

    End Function

    ''' <summary>
    ''' Sends "h", the one-character document type, a fixed print-type flag and an 8-digit document
    ''' number.
    ''' </summary>
    Public Function ReimprimirDocumento(ByVal sTipo As String, ByVal sNumero As String) As UInt32

        Dim lResult As UInt32
        Try
            'tipo    "I" = factura, "D" = nota de debito, "C" = nota de credito,"N" = no fiscal
            'tipo de impresion (0=actual;1=original)
            NewMessage()
            AddMessageField("h", 1)
            AddMessageField(sTipo, 1)
            ' The print-type flag is always "0"; no parameter selects the other value named in the
            ' comment above.
            AddMessageField("0", 1)

            ' "123" becomes "00000123". PadLeft does not shorten a number longer than 8
            ' characters.
            sNumero = sNumero.PadLeft(8, "0")
            AddMessageField(sNumero, 8)
            lResult = SendSerialMessage(150000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR
        End Try

        Return lResult
    End Function

#End Region

#Region "Comandos para impresión de texto no fiscal"

    ''' <summary>
    ''' Sends the single command "S". CerrarDNF below sends "T" in the same way.
    ''' </summary>
    Public Function AbrirDNF() As UInt32
        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("S", 1)
            lResult = SendSerialMessage(3000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult
    End Function

    Public Function CerrarDNF() As UInt32

        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("T", 1)
            lResult = SendSerialMessage(5000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult
    End Function


    ''' <summary>
    ''' Sends "V" followed by sLinea at its own length, with no padding, no truncation and no ESC
    ''' prefix, unlike TextoNoFiscalEnriquecido.
    ''' </summary>
    Public Function TextoNoFiscal(ByVal sLinea As String) As UInt32
        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("V", 1)
            AddMessageField(sLinea, sLinea.Length)
            lResult = SendSerialMessage(3000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Builds a "V" command whose text is preceded by ESC and a style byte, or by ESC and five
    ''' barcode bytes, then sends it. This method has no Try, so exceptions reach the caller instead
    ''' of becoming UNKNOWN_ERROR.
    ''' </summary>
    Public Function TextoNoFiscalEnriquecido( _
                            ByVal lineaComen As String, _
                            ByVal m_bNegrita As Boolean, ByVal m_bDobleAlto As Boolean, _
                            ByVal m_bDobleAncho As Boolean, ByVal m_bSubrayado As Boolean, _
                            ByVal m_bReducido As Boolean, ByVal m_bCodigoBarra As Boolean, _
                            ByVal nTipoCodigoBarra As UInt16, ByVal m_strAlto As String, _
                            ByVal m_nAncho As String, ByVal m_nImprime As UInt16) As UInt32
        Dim pszString(512) As Byte
        pszString(0) = Asc("V")

        ' Byte 2 starts at zero and collects style bits. The bold bit is assigned and the others
        ' are added to it, so bold plus underline gives &H4 + &H20 = &H24.
        pszString(1) = 27

        If m_bNegrita Then
            pszString(2) = &H4
        End If
        If m_bDobleAlto Then
            pszString(2) += &H8
        End If
        If m_bDobleAncho Then
            pszString(2) += &H10
        End If
        If m_bSubrayado Then
            pszString(2) += &H20
        End If
        If m_bReducido Then
            pszString(2) += &H40
        End If

        If m_bCodigoBarra Then
            ' Barcode mode overwrites byte 2 with &H80, which drops any style bits set above.
            pszString(2) = &H80
            pszString(3) = nTipoCodigoBarra
            ' Adding &H30 turns 0 through 9 into the ASCII digits "0" through "9", and an m_nAncho
            ' of "2" yields a width byte of 3. A non-numeric string, or a result above 255, throws
            ' when it is stored in a Byte.
            pszString(4) = m_nImprime + &H30
            pszString(5) = CInt(m_nAncho) + 1
            pszString(6) = CInt(m_strAlto)

        End If


        Call NewMessage()
        Dim strOption As String
        Dim lRes As UInt32
        ' When any style flag is set, only the three style bytes are sent, unless m_bCodigoBarra
        ' is also true: then the barcode bytes are sent, as in ObtenerTextoNoFiscalEnriquecido.
        If (m_bNegrita Or m_bDobleAlto Or m_bDobleAncho Or m_bSubrayado Or m_bReducido) And Not m_bCodigoBarra Then
            strOption = Chr(pszString(0)) & Chr(pszString(1)) & Chr(pszString(2))
        ElseIf m_bCodigoBarra Then
            ' Zero bytes are kept here, so a barcode type or height of 0 is sent as Chr(0),
            ' whereas ObtenerTextoNoFiscalEnriquecido drops them.
            strOption = Chr(pszString(0)) & Chr(pszString(1)) & Chr(pszString(2)) & Chr(pszString(3)) & Chr(pszString(4)) & Chr(pszString(5)) & Chr(pszString(6))
        Else
            ' With no style, only "V" and ESC precede the text.
            strOption = Chr(pszString(0)) & Chr(pszString(1))
        End If
        strOption = strOption & lineaComen
        ' The prefix and the text travel as one field whose width is their combined length.
        lRes = AddMessageField(strOption, Len(strOption))

        lRes = SendSerialMessage(5000)
        If (lRes) Then
            Return lRes
        End If

        Do
            lRes = GetCommunicationState()
        Loop While lRes = PORT_IDLE

        lRes = GetLastCommError()

        Return lRes
    End Function

    ''' <summary>
    ''' Sends "V" plus a one-character option field, which defaults to "0", with no ESC byte between
    ''' them.
    ''' </summary>
    Public Function AbrirGavetaDinero(Optional ByVal sOption As String = "0") As UInt32
        Dim lResult As UInt32
        Try

            NewMessage()
            AddMessageField("V", 1)
            AddMessageField(sOption, 1)
            lResult = SendSerialMessage(2000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult

    End Function

    ''' <summary>
    ''' Builds, without sending anything, the same ESC-led prefix as TextoNoFiscalEnriquecido but
    ''' without the "V" command, follows it with texto, and returns the result.
    ''' </summary>
    Public Function ObtenerTextoNoFiscalEnriquecido( _
                                        ByVal texto As String, _
                                        ByVal m_bNegrita As Boolean, ByVal m_bDobleAlto As Boolean, _
                                        ByVal m_bDobleAncho As Boolean, ByVal m_bSubrayado As Boolean, _
                                        ByVal m_bReducido As Boolean, ByVal m_bCodigoBarra As Boolean, _
                                        ByVal nTipoCodigoBarra As UInt16, ByVal m_strAlto As String, _
                                        ByVal m_nAncho As String, ByVal m_nImprime As UInt16) As String

        Dim pszString(6) As Byte

        pszString(0) = &H1B

        If m_bNegrita Then
            pszString(1) = &H4
        End If
        If m_bDobleAlto Then
            pszString(1) += &H8
        End If
        If m_bDobleAncho Then
            pszString(1) += &H10
        End If
        If m_bSubrayado Then
            pszString(1) += &H20
        End If

        If m_bReducido Then
            pszString(1) += &H40
        End If

        If m_bCodigoBarra Then
            pszString(1) = &H80
            pszString(2) = nTipoCodigoBarra
            pszString(3) = m_nImprime + &H30
            pszString(4) = CInt(m_nAncho) + 1
            pszString(5) = CInt(m_strAlto)

        End If

        ' Removing zero bytes drops the unused slots. Bold alone yields ESC, &H4 and then the
        ' text; no style yields ESC and then the text. A computed zero, such as a barcode height
        ' of "0", is dropped too, which shifts the later bytes forward. Zero bytes in texto itself
        ' are appended after the filter and kept.
        pszString = pszString.Where(Function(c) c <> 0).
                        Concat(
                            Encoding.GetEncoding(1252). _
                            GetBytes(texto)).
                 ToArray()

        ' The bytes round-trip through code page 1252, so each prefix byte comes back as one
        ' character of the returned string.
        Return Encoding.GetEncoding(1252).GetString(pszString)
    End Function

#End Region

#Region "Comandos para la impresión de reportes"

    ''' <summary>
    ''' Sends "X" alone. ReporteZ below differs only in the command "Z" and the number passed to
    ''' SendSerialMessage.
    ''' </summary>
    Public Function ReporteX() As UInt32

        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("X", 1)
            lResult = SendSerialMessage(15000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE
            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult
    End Function

    Public Function ReporteZ() As UInt32

        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("Z", 1)
            lResult = SendSerialMessage(18000)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()


        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Sends "W0" with the start and end numbers each zero-padded to 8 digits: "15" and "20" become
    ''' "00000015" and "00000020".
    ''' </summary>
    Public Function ReporteMfNumZ(ByVal sNumZini As String, sNumZfin As String) As UInt32

        Dim lResult As UInt32
        Try
            NewMessage()
            AddMessageField("W0", 2)

            sNumZini = sNumZini.PadLeft(8, "0")
            AddMessageField(sNumZini, 8)

            sNumZfin = sNumZfin.PadLeft(8, "0")
            AddMessageField(sNumZfin, 8)

            ' Passes 0 to SendSerialMessage, as ReporteMfFecha does.
            lResult = SendSerialMessage(0)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Sends "W1" with both dates after removing "/" and "-". A dd/mm/yyyy value yields eight
    ''' digits, but nothing pads or checks the length, so other formats are passed through as given.
    ''' </summary>
    Public Function ReporteMfFecha(ByVal sFechaZini As String, sFechaZfin As String) As UInt32
        Dim lResult As UInt32

        Try
            NewMessage()
            AddMessageField("W1", 2)

            sFechaZini = sFechaZini.Replace("/", "").Replace("-", "")
            AddMessageField(sFechaZini, 8)

            sFechaZfin = sFechaZfin.Replace("/", "").Replace("-", "")
            AddMessageField(sFechaZfin, 8)

            lResult = SendSerialMessage(0)
            If lResult Then
                Return lResult
            End If

            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()

        Catch ex As Exception
            lResult = UNKNOWN_ERROR

        End Try
        Return lResult
    End Function


#End Region


End Class
