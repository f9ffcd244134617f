' Builds command messages for the fiscal printer: item sale lines, two item variants preceded by
' chunked description text, and subtotal queries whose replies are parsed into the shared
' pRetornoSubtotal and pRetornoSubtotalT structures. Every exchange follows the same order:
' NewMessage, then AddMessageField calls, then SendSerialMessage with a timeout. The code then
' polls GetCommunicationState until it leaves PORT_IDLE and reads GetLastCommError, and only after
' that reads GetResponseField. A nonzero status at any step ends the method with that code. Any
' exception is turned into UNKNOWN_ERROR.
Option Strict Off
Option Explicit On

Imports System
Imports System.Text

Partial Public Class FenvalixComClass


    ''' <summary>
    ''' Sends an item whose description may span several lines. Every description line except the
    ''' last is printed through TextoNoFiscal. The last line goes into the item message itself when
    ''' the quantity is exactly 1; otherwise a "qty unit xprice" text goes there. sCantidad carries
    ''' three implied decimals and sPrecio two. The result is the status of the item exchange, or
    ''' the first nonzero error from a text line or a send.
    ''' </summary>
    Public Function Item2(ByVal sDescripcion As String, ByVal sCantidad As String, ByVal sPrecio As String, ByVal sImpuesto As String, ByVal sTipo As String, ByVal sUnidad As String, Optional ByVal iCW As Integer = 40) As UInt32
        Dim lResult As UInt32 = 0
        Dim lError As UInt32 = 0
        Dim sDescAux2 As String
        Dim sPrecio2 As String
        Dim sTotalItem As Decimal = 0
        Dim qty As Decimal = 0
        Dim pr As Decimal = 0
        ' Leading zeros are stripped so an all-zero input becomes empty and is reset to "0", which
        ' keeps the CDec calls below from failing on an empty string.
        sPrecio = sPrecio.TrimStart("0")
        sCantidad = sCantidad.TrimStart("0")
        If sPrecio = "" Then
            sPrecio = "0"
        End If
        If sCantidad = "" Then
            sCantidad = "0"
        End If
        Try
            ' The total is in price units, with the quantity scaled by 1000. Example: sCantidad
            ' "2500" and sPrecio "199" give 2.5 * 199 = 497.5, which rounds half away from zero to
            ' 498.
            sTotalItem = Convert.ToDouble(CDec(sCantidad) / 1000) * Convert.ToDouble(sPrecio)
            sTotalItem = Math.Round(sTotalItem, 0, MidpointRounding.AwayFromZero)
            qty = CDec(sCantidad) / 1000
            pr = CDec(sPrecio) / 100
            ' lineCount counts down from the index of the last line, so it reaches 0 exactly when
            ' LineContent is the final line. If the list is empty, nothing is sent and 0 is
            ' returned.
            Dim itemLines As List(Of String) = SplitStringByLength(sDescripcion, iCW)
            Dim lineCount As Integer = itemLines.Count - 1
            Dim LineContent As String
            For Each LineContent In itemLines
                If lineCount = 0 Then
                    ' qty is 1 only when sCantidad is "1000" after trimming. In that case the last
                    ' line itself becomes the item text instead of a quantity-by-price text.
                    If qty = 1 Then
                        ' The last line is cut again into 20-character pieces, because the item
                        ' message holds only 20 characters of description. All pieces except the
                        ' last are printed as plain text.
                        Dim itemSubLines As List(Of String) = SplitStringByLength(LineContent, 20)
                        Dim subLineCount As Integer = itemSubLines.Count - 1
                        Dim sublineContent As String
                        For Each sublineContent In itemSubLines
                            If subLineCount = 0 Then
                                ' Totals above ten digits need the "H" form with a 12-digit amount
                                ' field; anything up to 9999999999 uses "N" with 10 digits. For
                                ' example, 10000000000 takes the "H" path.
                                If sTotalItem > 9999999999 Then
                                    sDescAux2 = sublineContent.PadRight(20)
                                    ' In this branch the amount field is the trimmed unit price
                                    ' string, not sTotalItem.
                                    sPrecio2 = sPrecio.PadLeft(12, "0")
                                    NewMessage()
                                    AddMessageField("H", 1)
                                    AddMessageField(Left(sTipo, 1), 1)
                                    AddMessageField(sDescAux2, 20)
                                    AddMessageField(sPrecio2, 12)
                                    AddMessageField(Left(sImpuesto, 1), 1)
                                Else
                                    sDescAux2 = sublineContent.PadRight(20)
                                    sPrecio2 = sPrecio.PadLeft(10, "0")
                                    NewMessage()
                                    AddMessageField("N", 1)
                                    AddMessageField(Left(sTipo, 1), 1)
                                    AddMessageField(sDescAux2, 20)
                                    AddMessageField(sPrecio2, 10)
                                    AddMessageField(Left(sImpuesto, 1), 1)
                                End If
                                ' The item exchange ends the method either way: a send failure
                                ' returns that code, and otherwise the code after polling is
                                ' returned.
                                lResult = SendSerialMessage(4000)
                                If (lResult <> 0) Then
                                    lError = lResult
                                    GoTo SalidaFuncionError
                                End If
                                ' This polls for as long as the state reads PORT_IDLE. There is no
                                ' count or time limit here, so it returns only when the state
                                ' changes.
                                Do
                                    lResult = GetCommunicationState()
                                Loop While lResult = PORT_IDLE

                                ' On a successful send, the method's result is the last
                                ' communication error, so 0 means the printer accepted the item.
                                lError = GetLastCommError()
                                GoTo SalidaFuncionError
                            Else
                                lResult = TextoNoFiscal(sublineContent)
                                If lResult <> 0 Then
                                    lError = lResult
                                    GoTo SalidaFuncionError
                                End If
                                subLineCount = subLineCount - 1
                            End If
                        Next
                        ' This jump is reached only if itemSubLines is empty, because the last
                        ' sub-line always leaves the method. The jump then prints LineContent as
                        ' plain text.
                        GoTo EscritoItem
                    Else
                        ' When the quantity is not 1, the final description line is printed as
                        ' text first, and the item message then carries the computed
                        ' quantity-by-price text.
                        lResult = TextoNoFiscal(LineContent)
                        If (lResult <> 0) Then
                            lError = lResult
                            GoTo SalidaFuncionError
                        End If
                        If sTotalItem > 9999999999 Then
                            ' Example: sCantidad "1500", sPrecio "250", sUnidad "KG" give qty 1.5,
                            ' pr 2.50 and a total of 375. The text is "1.500 KG x2.50" and the
                            ' amount is "0000000375". The F3 and F2 formats use the current
                            ' culture's decimal separator.
                            sDescAux2 = qty.ToString("F3") + " " + sUnidad + " x" + pr.ToString("F2")
                            sDescAux2 = sDescAux2.PadRight(20)
                            ' The amount field is the rounded total, so in the example it is "375"
                            ' zero-padded to the field width.
                            sPrecio2 = sTotalItem.ToString.PadLeft(12, "0")
                            NewMessage()
                            AddMessageField("H", 1)
                            AddMessageField(Left(sTipo, 1), 1)
                            AddMessageField(sDescAux2, 20)
                            AddMessageField(sPrecio2, 12)
                            AddMessageField(Left(sImpuesto, 1), 1)
                        Else
                            sDescAux2 = qty.ToString("F3") + " " + sUnidad + " x" + pr.ToString("F2")

                            sDescAux2 = sDescAux2.PadRight(20)
                            sPrecio2 = sTotalItem.ToString.PadLeft(10, "0")
                            NewMessage()
                            AddMessageField("N", 1)
                            AddMessageField(Left(sTipo, 1), 1)
                            AddMessageField(sDescAux2, 20)
                            AddMessageField(sPrecio2, 10)
                            AddMessageField(Left(sImpuesto, 1), 1)
                        End If

                        ' The sending and polling steps are the same as in the quantity-1 branch,
                        ' and the method ends after this exchange.
                        lResult = SendSerialMessage(4000)
                        If lResult <> 0 Then
                            lError = lResult
                            GoTo SalidaFuncionError
                        End If
                        Do
                            lResult = GetCommunicationState()
                        Loop While lResult = PORT_IDLE

                        lError = GetLastCommError()
                        GoTo SalidaFuncionError
                    End If
                Else
EscritoItem:
                    ' Lines before the last are printed as non-fiscal text in order, and the
                    ' countdown moves toward the final line.
                    lResult = TextoNoFiscal(LineContent)
                    If lResult <> 0 Then
                        lError = lResult
                        GoTo SalidaFuncionError
                    End If
                    lineCount = lineCount - 1
                End If
            Next
        Catch ex As Exception
            ' Any exception, such as a non-numeric quantity or price, is reported as
            ' UNKNOWN_ERROR.
            lResult = UNKNOWN_ERROR
            GoTo SalidaFuncion
        End Try
' The two exits keep lResult for the exception path and lError for every path that went through a
' send or a text call.
SalidaFuncion:
        Return lResult
SalidaFuncionError:
        Return lError
    End Function

    ''' <summary>
    ''' First prints the description as one "V" message per iCW-wide chunk. If every chunk succeeds,
    ''' it sends one item message whose text is the quantity and price with decimal commas inserted.
    ''' The first nonzero chunk status is returned without sending the item.
    ''' </summary>
    Public Function ItemDesc(ByVal sDescripcion As String, ByVal sCantidad As String, ByVal sPrecio As String, ByVal sImpuesto As String, ByVal sTipo As String, Optional ByVal iCW As Integer = 40) As UInt32
        Dim lResult As UInt32 = 0
        Dim lError As UInt32 = 0
        Dim sDescAux2 As String
        Dim sPrecio2 As String
        Dim sTotalItem As Decimal = 0

        ' Trimming leading zeros and falling back to "0" keeps CDec below from seeing an empty
        ' string.
        sPrecio = sPrecio.TrimStart("0")
        sCantidad = sCantidad.TrimStart("0")

        If sPrecio = "" Then
            sPrecio = "0"
        End If
        If sCantidad = "" Then
            sCantidad = "0"
        End If

        Try


            Dim iLines As Integer
            Dim i As Integer
            iLines = sDescripcion.Length
            ' This is the ceiling of the length divided by iCW. A 95-character text with iCW 40
            ' gives 94 \ 40 + 1 = 3 chunks of 40, 40 and 15 characters. An empty text gives -1 \
            ' 40 + 1 = 1, so one empty "V" message is still sent. An iCW of 0 throws and yields
            ' UNKNOWN_ERROR.
            iLines = (iLines - 1) \ iCW + 1

            For i = 1 To iLines
                NewMessage()
                AddMessageField("V", 1)
                AddMessageField(Left(sDescripcion, iCW), Left(sDescripcion, iCW).Length)
                ' The chunk just added is removed, so the next pass takes the following iCW
                ' characters. The final short chunk is left in place, since the loop ends there.
                If sDescripcion.Length > iCW Then sDescripcion = sDescripcion.Remove(0, iCW)
                lResult = SendSerialMessage(3000)
                If (lResult <> 0) Then Exit For
                Do
                    lResult = GetCommunicationState()
                Loop While lResult = PORT_IDLE

                ' A chunk counts as printed only when the communication error after polling is 0;
                ' the first failure stops the loop with that code in lResult.
                lResult = GetLastCommError()
                If lResult <> 0 Then
                    Exit For
                End If
            Next


            ' The item is sent only after every description chunk succeeded. Otherwise lResult
            ' still holds the chunk error and is returned at SalidaFuncion.
            If lResult = 0 Then

                sCantidad = Convert.ToString(CDec(sCantidad))
                sPrecio = Convert.ToString(CDec(sPrecio))

                ' sTotalItem is a Decimal, so the product keeps its fraction until the Math.Round on
                ' the next line rounds it half away from zero, as Item does.
                sTotalItem = (CDec(sCantidad) / 1000) * CDec(sPrecio)
                ' Example: sCantidad "1500" and sPrecio "250" give 1.5 * 250 = 375, sent as
                ' "0000000375" in the 10-digit form.
                sTotalItem = CLng(Math.Round(sTotalItem, 0, MidpointRounding.AwayFromZero))


                ' Totals above ten digits switch to the "`" command with a 12-digit amount field;
                ' "[" with 10 digits covers the rest.
                If sTotalItem > 9999999999 Then
                    sPrecio2 = CLng(sTotalItem).ToString.PadLeft(12, "0")
                    ' Padding to at least 3 and 4 digits keeps the Left and Right calls below
                    ' valid for the two and three implied decimals. For example, price "7" becomes
                    ' "007" and quantity "5" becomes "0005".
                    If sPrecio.Length < 3 Then
                        sPrecio = Mid("000", 1, 3 - sPrecio.Length) + sPrecio
                    End If

                    If Len(sCantidad) < 4 Then
                        sCantidad = Mid("0000", 1, 4 - sCantidad.Length) + sCantidad
                    End If

                    ' Example: "1500" and "250" give "1,500xBs2,50", and "0005" with "007" gives
                    ' "0,005xBs0,07".
                    sDescAux2 = Left(sCantidad, Len(sCantidad) - 3) & "," & Right(sCantidad, 3) & "xBs" & Left(sPrecio, Len(sPrecio) - 2) & "," & Right(sPrecio, 2)
                    ' The text is forced to exactly 20 characters: shorter text is padded with
                    ' spaces and longer text is cut.
                    If sDescAux2.Length <= 20 Then
                        sDescAux2 = sDescAux2.PadRight(20, " ")
                    Else
                        sDescAux2 = Left(sDescAux2, 20)
                    End If

                    NewMessage()
                    AddMessageField("`", 1)
                    AddMessageField(Left(sTipo, 1), 1)
                    AddMessageField(sDescAux2, 20)
                    AddMessageField(sPrecio2, 12)
                    AddMessageField((Left(sImpuesto, 1)), 1)

                Else
                    sPrecio2 = CLng(sTotalItem).ToString.PadLeft(10, "0")
                    If sPrecio.Length < 3 Then
                        sPrecio = Mid("000", 1, 3 - sPrecio.Length) + sPrecio
                    End If

                    If Len(sCantidad) < 4 Then
                        sCantidad = Mid("0000", 1, 4 - sCantidad.Length) + sCantidad
                    End If

                    sDescAux2 = Left(sCantidad, Len(sCantidad) - 3) & "," & Right(sCantidad, 3) & "xBs" & Left(sPrecio, Len(sPrecio) - 2) & "," & Right(sPrecio, 2)
                    If sDescAux2.Length <= 20 Then
                        sDescAux2 = sDescAux2.PadRight(20, " ")
                    Else
                        sDescAux2 = Left(sDescAux2, 20)
                    End If

                    NewMessage()
                    AddMessageField("[", 1)
                    AddMessageField(Left(sTipo, 1), 1)
                    AddMessageField(sDescAux2, 20)
                    AddMessageField(sPrecio2, 10)
                    AddMessageField((Left(sImpuesto, 1)), 1)

                End If

                ' A send failure returns its code directly. Otherwise the result is the
                ' communication error read after polling.
                lResult = SendSerialMessage(3000)
                If lResult <> 0 Then
                    lError = lResult
                    GoTo SalidaFuncionError
                End If
                Do
                    lResult = GetCommunicationState()
                Loop While lResult = PORT_IDLE

                lResult = GetLastCommError()
            End If

        Catch ex As Exception
            ' Parse or conversion exceptions anywhere above become UNKNOWN_ERROR.
            lResult = UNKNOWN_ERROR
            GoTo SalidaFuncion
        End Try
SalidaFuncion:
        Return lResult
SalidaFuncionError:
        Return lError
    End Function

    ''' <summary>
    ''' Works the same way as ItemDesc, including the chunked "V" description, the total and the
    ''' comma-formatted text. It differs only in the command letters of the final item message.
    ''' </summary>
    Public Function ItemDev(ByVal sDescripcion As String, ByVal sCantidad As String, ByVal sPrecio As String, ByVal sImpuesto As String, ByVal sTipo As String, Optional ByVal iCW As Integer = 40) As UInt32
        Dim lResult As UInt32 = 0
        Dim lError As UInt32 = 0
        Dim sDescAux2 As String
        Dim sPrecio2 As String
        Dim sTotalItem As Decimal = 0

        sPrecio = sPrecio.TrimStart("0")
        sCantidad = sCantidad.TrimStart("0")

        If sPrecio = "" Then
            sPrecio = "0"
        End If
        If sCantidad = "" Then
            sCantidad = "0"
        End If

        Try


            Dim iLines As Integer
            Dim i As Integer
            iLines = sDescripcion.Length
            iLines = (iLines - 1) \ iCW + 1

            For i = 1 To iLines
                NewMessage()
                AddMessageField("V", 1)
                AddMessageField(Left(sDescripcion, iCW), Left(sDescripcion, iCW).Length)
                If sDescripcion.Length > iCW Then sDescripcion = sDescripcion.Remove(0, iCW)
                lResult = SendSerialMessage(3000)
                If (lResult <> 0) Then Exit For
                Do
                    lResult = GetCommunicationState()
                Loop While lResult = PORT_IDLE

                lResult = GetLastCommError()
                If lResult <> 0 Then
                    Exit For
                End If
            Next


            If lResult = 0 Then

                sCantidad = Convert.ToString(CDec(sCantidad))
                sPrecio = Convert.ToString(CDec(sPrecio))

                sTotalItem = (CDec(sCantidad) / 1000) * CDec(sPrecio)
                sTotalItem = CLng(Math.Round(sTotalItem, 0, MidpointRounding.AwayFromZero))


                If sTotalItem > 9999999999 Then
                    sPrecio2 = CLng(sTotalItem).ToString.PadLeft(12, "0")
                    If sPrecio.Length < 3 Then
                        sPrecio = Mid("000", 1, 3 - sPrecio.Length) + sPrecio
                    End If

                    If Len(sCantidad) < 4 Then
                        sCantidad = Mid("0000", 1, 4 - sCantidad.Length) + sCantidad
                    End If

                    sDescAux2 = Left(sCantidad, Len(sCantidad) - 3) & "," & Right(sCantidad, 3) & "xBs" & Left(sPrecio, Len(sPrecio) - 2) & "," & Right(sPrecio, 2)
                    If sDescAux2.Length <= 20 Then
                        sDescAux2 = sDescAux2.PadRight(20, " ")
                    Else
                        sDescAux2 = Left(sDescAux2, 20)
                    End If

                    NewMessage()
                    ' "I" is used for totals above ten digits with a 12-digit amount field, and
                    ' "R" with 10 digits otherwise.
                    AddMessageField("I", 1)
                    AddMessageField(Left(sTipo, 1), 1)
                    AddMessageField(sDescAux2, 20)
                    AddMessageField(sPrecio2, 12)
                    AddMessageField((Left(sImpuesto, 1)), 1)

                Else
                    sPrecio2 = CLng(sTotalItem).ToString.PadLeft(10, "0")
                    If sPrecio.Length < 3 Then
                        sPrecio = Mid("000", 1, 3 - sPrecio.Length) + sPrecio
                    End If

                    If Len(sCantidad) < 4 Then
                        sCantidad = Mid("0000", 1, 4 - sCantidad.Length) + sCantidad
                    End If

                    sDescAux2 = Left(sCantidad, Len(sCantidad) - 3) & "," & Right(sCantidad, 3) & "xBs" & Left(sPrecio, Len(sPrecio) - 2) & "," & Right(sPrecio, 2)
                    If sDescAux2.Length <= 20 Then
                        sDescAux2 = sDescAux2.PadRight(20, " ")
                    Else
                        sDescAux2 = Left(sDescAux2, 20)
                    End If

                    NewMessage()
                    AddMessageField("R", 1)
                    AddMessageField(Left(sTipo, 1), 1)
                    AddMessageField(sDescAux2, 20)
                    AddMessageField(sPrecio2, 10)
                    AddMessageField((Left(sImpuesto, 1)), 1)

                End If

                lResult = SendSerialMessage(3000)
                If lResult <> 0 Then
                    lError = lResult
                    GoTo SalidaFuncionError
                End If
                Do
                    lResult = GetCommunicationState()
                Loop While lResult = PORT_IDLE

                lResult = GetLastCommError()
            End If

        Catch ex As Exception
            lResult = UNKNOWN_ERROR
            GoTo SalidaFuncion
        End Try
SalidaFuncion:
        Return lResult
SalidaFuncionError:
        Return lError
    End Function

    ''' <summary>
    ''' Sends "O1" and, on success, stores the first reply field in pRetornoSubtotal as a Double
    ''' and, when it fits, as a UInt32.
    ''' </summary>
    Public Function Subtotal() As UInt32
        Dim lResult As UInt32 = 0
        Dim lError As UInt32
        Dim sDescAux2(19) As Byte
        Dim lLength As UInt32

        lResult = 0

        ' Both fields are zeroed first, so they read 0 after any failed exchange.
        pRetornoSubtotal.llSubtotal = 0
        pRetornoSubtotal.uiSubtotal = 0

        Try

            NewMessage()
            AddMessageField("O1", 2)
            lResult = SendSerialMessage(5000)
            If lResult <> 0 Then
                lError = lResult
                GoTo SalidaFuncionError
            End If
            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lError = GetLastCommError()
            If (lError = 0) Then
                GetResponseField(sDescAux2, lLength, 1)
                ' The 20-byte reply buffer is decoded as ASCII, and trailing NUL padding is
                ' trimmed before parsing.
                pRetornoSubtotal.llSubtotal = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                ' The UInt32 copy is set only when the value fits. A larger subtotal leaves
                ' uiSubtotal at 0 while llSubtotal keeps the full value.
                If pRetornoSubtotal.llSubtotal <= UInt32.MaxValue Then
                    pRetornoSubtotal.uiSubtotal = Convert.ToUInt32(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                End If

            End If
        Catch ex As Exception
            lResult = UNKNOWN_ERROR
            GoTo SalidaFuncion
        End Try
' This label comes first, so a normal run falls through and returns lError, the communication
' status. Only the exception path jumps past it to return UNKNOWN_ERROR.
SalidaFuncionError:
        Return lError
SalidaFuncion:
        Return lResult
    End Function

    ''' <summary>
    ''' Same exchange as Subtotal, but with the "OT" command followed by a 14-character amount
    ''' field. sMontoPago is passed as given, without the padding SubtotalT applies.
    ''' </summary>
    Public Function SubtotalT_sinRetorno(ByVal sMontoPago As String) As UInt32
        Dim lResult As UInt32 = 0
        Dim lError As UInt32
        Dim sDescAux2(19) As Byte
        Dim lLength As UInt32

        lResult = 0

        pRetornoSubtotal.llSubtotal = 0
        pRetornoSubtotal.uiSubtotal = 0

        Try

            NewMessage()
            AddMessageField("OT", 2)
            AddMessageField(sMontoPago, 14)
            lResult = SendSerialMessage(5000)
            If lResult <> 0 Then
                lError = lResult
                GoTo SalidaFuncionError
            End If
            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lError = GetLastCommError()
            If (lError = 0) Then
                GetResponseField(sDescAux2, lLength, 1)
                pRetornoSubtotal.llSubtotal = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                If pRetornoSubtotal.llSubtotal <= UInt32.MaxValue Then
                    pRetornoSubtotal.uiSubtotal = Convert.ToUInt32(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                End If

            End If
        Catch ex As Exception
            lResult = UNKNOWN_ERROR
            GoTo SalidaFuncion
        End Try
SalidaFuncionError:
        Return lError
SalidaFuncion:
        Return lResult
    End Function

    ''' <summary>
    ''' Sends the subtotal command with a payment amount and, on success, parses eleven reply fields
    ''' into pRetornoSubtotalT. The result is the communication status, or UNKNOWN_ERROR if a field
    ''' fails to parse.
    ''' </summary>
    Public Function SubtotalT(ByVal sMontoPago As String) As UInt32
        Dim lResult As UInt32 = 0
        Dim sDescAux2(1024) As Byte
        Dim lLength As UInt32

        ' Every output field is zeroed first, so a failed exchange leaves no values from an
        ' earlier call.
        pRetornoSubtotalT.llSubtotal = 0
        pRetornoSubtotalT.llTotAlicuotaA = 0
        pRetornoSubtotalT.llTotAlicuotaG = 0
        pRetornoSubtotalT.llTotAlicuotaR = 0
        pRetornoSubtotalT.llTotIGTF = 0
        pRetornoSubtotalT.llTotVenta_A = 0
        pRetornoSubtotalT.llTotVenta_E = 0
        pRetornoSubtotalT.llTotVenta_G = 0
        pRetornoSubtotalT.llTotVenta_P = 0
        pRetornoSubtotalT.llTotVenta_R = 0
        pRetornoSubtotalT.uiCantidadItems = 0
        ' Amounts of up to 12 characters are zero-padded to 12, and longer ones to 14. For
        ' example, "500" becomes "000000000500" and a 13-character amount gets one leading zero.
        ' An amount longer than 14 stays as is and takes the 12-length branch below.
        If sMontoPago.Length > 12 Then
            sMontoPago = sMontoPago.PadLeft(14, "0")
        Else
            sMontoPago = sMontoPago.PadLeft(12, "0")
        End If

        Try

            NewMessage()
            AddMessageField(Chr(196), 1)
            AddMessageField("T", 1)

            If sMontoPago.Length = 14 Then
                AddMessageField(sMontoPago, 14)
            Else
                AddMessageField(sMontoPago, 12)
            End If

            ' A send failure returns at once, with the output fields still zeroed.
            lResult = SendSerialMessage(5000)
            If lResult <> 0 Then
                Return lResult
            End If
            Do
                lResult = GetCommunicationState()
            Loop While lResult = PORT_IDLE

            lResult = GetLastCommError()
            If (lResult = 0) Then
                '''' Subtotal
                GetResponseField(sDescAux2, lLength, 1)
                pRetornoSubtotalT.llSubtotal = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                ' Clearing the whole buffer before each read lets the NUL trim remove the unused
                ' tail. Otherwise, any bytes the next read does not overwrite would still hold the
                ' previous field.
                Array.Clear(sDescAux2, 0, 1024)
                '''' TOTAL VENTAS-E
                GetResponseField(sDescAux2, lLength, 2)
                pRetornoSubtotalT.llTotVenta_E = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                Array.Clear(sDescAux2, 0, 1024)
                '''' TOTAL VENTAS-G
                GetResponseField(sDescAux2, lLength, 3)
                pRetornoSubtotalT.llTotVenta_G = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                Array.Clear(sDescAux2, 0, 1024)
                GetResponseField(sDescAux2, lLength, 4)
                ' Field 4 holds the G tax amount that goes with the G sales total in field 3.
                ' Fields 6 and 8 play the same role for R and A.
                pRetornoSubtotalT.llTotAlicuotaG = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                Array.Clear(sDescAux2, 0, 1024)
                '''' TOTAL VENTAS-R
                GetResponseField(sDescAux2, lLength, 5)
                pRetornoSubtotalT.llTotVenta_R = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                Array.Clear(sDescAux2, 0, 1024)
                GetResponseField(sDescAux2, lLength, 6)
                pRetornoSubtotalT.llTotAlicuotaR = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                Array.Clear(sDescAux2, 0, 1024)
                '''' TOTAL VENTAS-A
                GetResponseField(sDescAux2, lLength, 7)
                pRetornoSubtotalT.llTotVenta_A = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                Array.Clear(sDescAux2, 0, 1024)
                GetResponseField(sDescAux2, lLength, 8)
                pRetornoSubtotalT.llTotAlicuotaA = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                Array.Clear(sDescAux2, 0, 1024)
                '''' Totales de Controlos:
                ''''<<< Total Cantidad de Items >>>
                GetResponseField(sDescAux2, lLength, 9)
                ' The item count is parsed as a whole number, so a reply with a fractional or
                ' signed value here throws and ends in UNKNOWN_ERROR.
                pRetornoSubtotalT.uiCantidadItems = Convert.ToUInt32(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                Array.Clear(sDescAux2, 0, 1024)
                ''''<<< TOTAL VENTAS-P >>>
                GetResponseField(sDescAux2, lLength, 10)
                pRetornoSubtotalT.llTotVenta_P = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))
                Array.Clear(sDescAux2, 0, 1024)
                ''''<<< TOTAL IGTF >>>
                GetResponseField(sDescAux2, lLength, 11)
                pRetornoSubtotalT.llTotIGTF = Convert.ToDouble(Encoding.ASCII.GetString(sDescAux2).Trim(ControlChars.NullChar))

            End If
        Catch ex As Exception
            ' If a parse throws partway, the fields already read keep their values and the
            ' remaining ones stay zero.
            lResult = UNKNOWN_ERROR
            GoTo SalidaFuncion
        End Try
SalidaFuncion:
        Return lResult

    End Function

End Class
