Partial Public Class FenvalixComClass
#Region "Variable global"

#Region "Campos Entrada"
    'Retorno de cada función 


#End Region


#End Region

#Region "Comandos de la Impresora"

#Region "Interface de alto nivel\Lectura de contadores"

    ''' <summary>
    ''' ObtenerContadores , comando [ Y3 ]
    ''' </summary>
    ''' <returns>
    ''' pRetornoContadores
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' ObtenerContadores , comando [ Y3 ]
    ''' </remarks>
    ''' <history>
    ''' 18/04/2014   Se migra a Versión 8
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function ObtenerContadores() As UInt16
        ' The upper bound is 512, so the buffer holds 513 zero-filled bytes. The zeros left after
        ' the field mark its end once decoded.
        Dim szField(512) As Byte
        Dim lFieldLength As UInteger
        Dim lReturnValue As UInteger
        Dim sReturn As String = ""

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField("Y3", 2)

            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(3000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                ' A non-zero send result returns at once, and nothing is read from the reply.
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                ' This busy-waits, with no sleep and no counter of its own, while the state is
                ' PORT_IDLE. It ends only when the state changes.
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            lReturnValue = GetLastCommError()

            'Verificamos si hay error en la respuesta.
            If lReturnValue Then
                Return lReturnValue
            End If

            GetResponseField(szField, lFieldLength, 1)

            ' The whole buffer is decoded and the null padding is trimmed from both ends. The cut
            ' relies on that zero padding, not on lFieldLength, so a value cannot end in a null
            ' byte.
            sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
            ' An empty reply leaves all four counters at the values from the previous call.
            If Len(Trim(sReturn)) > 0 Then
                'Cargamos campos para retorno
                '=======================================================
                Dim iInd As Integer = 0

                ' Field 1 holds four counters separated by '*'. For example, "12*3*7*1" gives open
                ' invoice 12, voided invoice 3, open credit note 7 and voided credit note 1. Mid
                ' is 1-based, so Mid(s, 1, i) takes the i characters before the '*'. A missing '*'
                ' makes IndexOf return -1 and Mid throw, and counters already set stay set.
                iInd = sReturn.IndexOf("*")
                'Ult nro Factura Abierta
                pRetornoContadores.uiUltFacturaAbierta = Convert.ToUInt32(Mid(sReturn, 1, iInd))

                sReturn = sReturn.Remove(0, iInd + 1)
                iInd = sReturn.IndexOf("*")
                'Ult nro Factura Anulada
                pRetornoContadores.uiUltFacturaAnulada = Convert.ToUInt32(Mid(sReturn, 1, iInd))

                sReturn = sReturn.Remove(0, iInd + 1)
                iInd = sReturn.IndexOf("*")
                'Ult nro Nota Credito
                pRetornoContadores.uiUltNCAbierta = Convert.ToUInt32(Mid(sReturn, 1, iInd))

                sReturn = sReturn.Remove(0, iInd + 1)
                sReturn = RTrim(sReturn)
                'Ult nro Nota Credito Anulada
                pRetornoContadores.uiUltNCAnulada = Convert.ToUInt32(Mid(sReturn, 1, sReturn.Length))

            End If

        Catch e As Exception
            ' Any exception, including a malformed counter, becomes UNKNOWN_ERROR. Values written
            ' before the throw are kept.
            lReturnValue = UNKNOWN_ERROR
        End Try


        Return lReturnValue
    End Function


#End Region

#Region "Interface de alto nivel\Ejecutar Información"
    ''' <summary>
    ''' ObtenerInfoVcom , comando [ ° ]
    ''' </summary>
    ''' <returns>
    ''' pRetornoObtenerInfoVcom
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' ObtenerInfoVcom , comando [ ° ]
    ''' </remarks>
    ''' <history>
    ''' 20/06/2016   Se implementa
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function ObtenerInfoVcom() As UInt16
        Dim szField(512) As Byte
        Dim lFieldLength As UInteger
        Dim lReturnValue As UInteger
        Dim sReturn As String = ""

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField(Chr(176), 1)

            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(3000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            lReturnValue = GetLastCommError()

            'Verificamos si hay error en la respuesta.
            If lReturnValue Then
                Return lReturnValue
            End If

            GetResponseField(szField, lFieldLength, 1)

            sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
            If Len(Trim(sReturn)) > 0 Then
                'Cargamos campos para retorno
                '=======================================================
                'Modelo
                Select Case sReturn
                    ' Model codes 1 to 4 map to names. Any other code leaves sModelo as it was,
                    ' and ObtenerUrl and EstablecerUrl choose their URL layout from it.
                    Case "1"
                        pRetornoObtenerInfoVcom.sModelo = "VCOM-IW"
                    Case "2"
                        pRetornoObtenerInfoVcom.sModelo = "ISC-DT/I"
                    Case "3"
                        pRetornoObtenerInfoVcom.sModelo = "VCOM-E"
                    Case "4"
                        pRetornoObtenerInfoVcom.sModelo = "ISC-DT/E"
                End Select


                'Version Fw
                ReDim szField(512)
                ' A fresh zeroed buffer is needed before each field, so a shorter value does not
                ' pick up the tail of the previous one.
                GetResponseField(szField, lFieldLength, 2)

                sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
                ' Each later field is read only when the one before it is non-empty.
                If Len(Trim(sReturn)) > 0 Then
                    pRetornoObtenerInfoVcom.sVersion = sReturn

                    'Terminal Id
                    ReDim szField(512)
                    GetResponseField(szField, lFieldLength, 3)

                    sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
                    If Len(Trim(sReturn)) > 0 Then
                        pRetornoObtenerInfoVcom.sTerminalId = sReturn

                        'Mac
                        ReDim szField(512)
                        GetResponseField(szField, lFieldLength, 4)

                        sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
                        If Len(Trim(sReturn)) > 0 Then
                            pRetornoObtenerInfoVcom.sMacAddr = sReturn

                            'Version lector
                            ReDim szField(512)
                            GetResponseField(szField, lFieldLength, 5)

                            sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
                            If Len(Trim(sReturn)) > 0 Then
                                ' Field 5 is appended to the firmware version. For example, "2.10"
                                ' and "5" give "2.10.5". Without field 5 the version is field 2
                                ' alone.
                                pRetornoObtenerInfoVcom.sVersion = pRetornoObtenerInfoVcom.sVersion & "." & sReturn
                            End If

                        End If

                    End If

                End If

            End If

        Catch e As Exception
            lReturnValue = UNKNOWN_ERROR
        End Try

        Return lReturnValue
    End Function

    ''' <summary>
    ''' ObtenerInfoRed , comando [ ± ]
    ''' </summary>
    ''' <returns>
    ''' pRetornoObtenerInfoRed
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' ObtenerInfoRed , comando [ ± ]
    ''' </remarks>
    ''' <history>
    ''' 20/06/2016   Se implementa
    ''' </history>
    ''' <history>
    ''' 23/08/2016   Se aumentan los niveles de calidad de señal  
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function ObtenerInfoRed() As UInt16
        Dim szField(512) As Byte
        Dim lFieldLength As UInteger
        Dim lReturnValue As UInteger
        Dim sReturn As String = ""

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField(Chr(177), 1)

            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(3000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            lReturnValue = GetLastCommError()

            'Verificamos si hay error en la respuesta.
            If lReturnValue Then
                Return lReturnValue
            End If

            GetResponseField(szField, lFieldLength, 1)

            sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
            If Len(Trim(sReturn)) > 0 Then

                'Cargamos campos para retorno
                '=======================================================
                'Direccion IP
                pRetornoObtenerInfoRed.sIpAddress = sReturn


                'Nombre Red
                ReDim szField(512)
                GetResponseField(szField, lFieldLength, 2)

                sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
                If Len(Trim(sReturn)) > 0 Then
                    pRetornoObtenerInfoRed.sSsid = sReturn

                    'Signal quality
                    ReDim szField(512)
                    GetResponseField(szField, lFieldLength, 3)

                    sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)

                    Dim iSignalQty As Integer
                    If Len(Trim(sReturn)) > 0 Then
                        ' Convert.ToInt16 throws on text that is not a number within Int16 range.
                        ' The call then returns UNKNOWN_ERROR, with the IP address and SSID
                        ' already stored.
                        iSignalQty = Convert.ToInt16(sReturn)
                        ' The bands are: above 95 is Excelent, 55 to 95 Very Good, 49 to 54 Good,
                        ' 30 to 48 Not Good, and 29 or less, negatives included, Bad. Callers
                        ' receive these labels as text, spelled exactly as here.
                        If iSignalQty > 95 Then
                            pRetornoObtenerInfoRed.sSignalQty = "Excelent"
                        ElseIf iSignalQty > 54 And iSignalQty <= 95 Then
                            pRetornoObtenerInfoRed.sSignalQty = "Very Good"
                        ElseIf iSignalQty > 48 And iSignalQty <= 54 Then
                            pRetornoObtenerInfoRed.sSignalQty = "Good"
                        ElseIf iSignalQty > 29 And iSignalQty <= 48 Then
                            pRetornoObtenerInfoRed.sSignalQty = "Not Good"
                        Else
                            pRetornoObtenerInfoRed.sSignalQty = "Bad"
                        End If
                    End If


                End If


            End If

        Catch e As Exception
            lReturnValue = UNKNOWN_ERROR
        End Try


        Return lReturnValue
    End Function


    Public Function ObtenerEstadoConexion() As UInt16
        Dim lReturnValue As UInteger

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField(Chr(180), 1)

            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(3000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            lReturnValue = GetLastCommError()

            'Verificamos si hay error en la respuesta.
            If lReturnValue = 0 Then
                pRetornoObtenerEstadoConexion.sEstado = "CONNECTED"
            Else
                pRetornoObtenerEstadoConexion.sEstado = "DISCONNECTED"
            End If

        Catch e As Exception
            lReturnValue = UNKNOWN_ERROR
        End Try

        Return lReturnValue
    End Function
#End Region


#Region "Comandos de Configuración del Fenvalix"

#Region "Interface de alto nivel\Establecer Red Inalambrica"
    ''' <summary>
    ''' EstablecerRedInalambrica , comando [ µ ]
    ''' </summary>
    ''' <returns>
    ''' --
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' EstablecerRedInalambrica , comando [ µ ]
    ''' </remarks>
    ''' <history>
    ''' 22/06/2016   Se implementa
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function EstablecerRedInalambrica(ByVal sSsid As String, ByVal sPassw As String) As UInt16
        Dim lReturnValue As UInteger

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField(Chr(181), 1)

            '2._ Separador de campo de datos:
            AddFieldSeparator()

            '3._ Nombre de Red:
            AddMessageField(sSsid, sSsid.Length)

            '4._ Separador de campo de datos:
            AddFieldSeparator()

            '5._ Clave Red:
            AddMessageField(sPassw, sPassw.Length)

            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(60000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                ' The field order sent is command, separator, SSID, separator, password. Nothing
                ' for either string throws at .Length, and the call returns UNKNOWN_ERROR before
                ' anything is sent.
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            lReturnValue = GetLastCommError()

        Catch e As Exception
            lReturnValue = UNKNOWN_ERROR
        End Try

        Return lReturnValue
    End Function

#End Region

#Region "Interface de alto nivel\Obtener Url"
    ''' <summary>
    ''' ObtenerUrl , comando [ ³ ]
    ''' </summary>
    ''' <returns>
    ''' pRetornoObtenerUrl
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' ObtenerUrl , comando [ ³ ]
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ObtenerUrl() As UInt16
        Dim szField(512) As Byte
        Dim lFieldLength As UInteger
        Dim lReturnValue As UInt16
        Dim sReturn As String = ""

        'Obtenemos info fenvalix para tomar el modelo.
        ObtenerInfoVcom()

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField(Chr(179), 1)

            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(3000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            lReturnValue = GetLastCommError()

            'Verificamos si hay error en la respuesta.
            If lReturnValue Then
                Return lReturnValue
            End If

            ' The model read by ObtenerInfoVcom picks the reply layout. Its return code is not
            ' looked at, so after a failed read the model is the one left by an earlier call, or
            ' empty, and the three-field layout is used.
            If RetornoObtenerInfoVcom.sModelo = "VCOM-IW" Or RetornoObtenerInfoVcom.sModelo = "ISC-DT/I" Then

                'URL completa
                GetResponseField(szField, lFieldLength, 1)

                sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
                If Len(Trim(sReturn)) > 0 Then
                    pRetornoObtenerUrl.sUrl = sReturn
                End If

            Else

                'Protocolo, resto de la url y puerto por separado
                Dim sPort As String = ""
                Dim sRestoUrl As String = ""
                Dim sProtocol As String = ""

                'Protocolo y host
                GetResponseField(szField, lFieldLength, 1)

                sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
                ' sUrl is written only when both host and path are non-empty. Otherwise it keeps
                ' the value from an earlier call.
                If Len(Trim(sReturn)) > 0 Then
                    sProtocol = sReturn

                    'Resto de la url
                    ReDim szField(512)
                    GetResponseField(szField, lFieldLength, 2)

                    sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
                    If Len(Trim(sReturn)) > 0 Then
                        sRestoUrl = sReturn

                        'Puerto
                        ReDim szField(512)
                        GetResponseField(szField, lFieldLength, 3)

                        sReturn = System.Text.Encoding.ASCII.GetString(szField).Trim(vbNullChar)
                        If Len(Trim(sReturn)) > 0 Then
                            sPort = sReturn
                            pRetornoObtenerUrl.sUrl = sProtocol & ":" & sPort & sRestoUrl
                        Else
                            pRetornoObtenerUrl.sUrl = sProtocol & sRestoUrl
                        End If

                    End If

                End If

            End If

        Catch e As Exception
            lReturnValue = UNKNOWN_ERROR
        End Try

        Return lReturnValue
    End Function

#End Region

#Region "Interface de alto nivel\Obtener Lista de Redes"

    ''' <summary>
    ''' ObtenerListaRedes , comando [ ¿ ]
    ''' </summary>
    ''' <returns>
    ''' pRetornoObtenerListaRedes
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' ObtenerListaRedes , comando [ ¿ ]
    ''' </remarks>
    ''' <history>
    ''' 20/06/2016   Se implementa
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function ObtenerListaRedes() As UInt16
        ' The upper bound is 4000, so the buffer holds 4001 bytes, compared with 513 elsewhere.
        ' The whole raw frame with the list is read into it.
        Dim szField(4000) As Byte
        Dim lReturnValue As UInteger

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField(Chr(191), 1)

            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(90000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            Dim lpFrameLength As UInteger
            ' The whole received frame is read instead of a single field. The result of
            ' GetReceivedFrame, not GetLastCommError, becomes the return code.
            lReturnValue = GetReceivedFrame(szField, lpFrameLength)

            'Cargamos campos para retorno
            '=======================================================
            If lpFrameLength > 0 Then
                ' The text is decoded as UTF-8 rather than ASCII, so non-ASCII network names are
                ' kept. The control bytes 0x02, 0x03, 0x06 and nulls are removed anywhere in the
                ' text, not only at the ends. lpFrameLength only decides empty or not, and the
                ' whole buffer is decoded.
                pRetornoObtenerListaRedes.sListaRedes = System.Text.Encoding.UTF8.GetString(szField).Replace(STX, "").Replace(ETX, "").Replace(ACK, "").Replace(ChrW(&H0), "")
            Else
                pRetornoObtenerListaRedes.sListaRedes = ""
            End If

        Catch e As Exception
            lReturnValue = UNKNOWN_ERROR
        End Try

        Return lReturnValue
    End Function

#End Region

#Region "Interface de alto nivel\Establecer Url"
    ''' <summary>
    ''' EstablecerUrl , comando [ · ]
    ''' </summary>
    ''' <returns>
    ''' --
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' EstablecerUrl , comando [ · ]
    ''' </remarks>
    ''' <history>
    ''' 27/06/2016   Se implementa
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function EstablecerUrl(ByVal sUrl As String) As UInt16
        Dim lReturnValue As UInt16
        'Variable busqueda por Puerto y Protocolo 
        Dim iIndic As Integer

        'Obtenemos info fenvalix para tomar el modelo.
        ObtenerInfoVcom()

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField(Chr(183), 1)

            '2._ Separador de campo de datos:
            AddFieldSeparator()

            ' These two models take the whole URL in one field. The others take host, path and
            ' port in three fields, in the same order that ObtenerUrl joins them back.
            If RetornoObtenerInfoVcom.sModelo = "VCOM-IW" Or RetornoObtenerInfoVcom.sModelo = "ISC-DT/I" Then

                '3._ URL completa:
                AddMessageField(sUrl, sUrl.Length)

            Else

                'Separamos la URL, protocolo, puerto y el reste de la url                
                Dim sPort As String = ""
                Dim sProtocol As String = ""

                'Partimos URL en Port & Resto de url
                sUrl = sUrl.Remove(0, 7)
                iIndic = sUrl.IndexOf(":")

                ' A colon at index 0 is not taken as a port separator, so that URL goes to the
                ' branch without a port.
                If iIndic > 0 Then
                    sProtocol = "http://" & Left(sUrl, iIndic)
                    sUrl = sUrl.Remove(0, iIndic + 1)

                    ' A path ("/") must follow the port. Without one IndexOf gives -1 and Left
                    ' throws, so the call returns UNKNOWN_ERROR and nothing is sent.
                    iIndic = sUrl.IndexOf("/")
                    sPort = Left(sUrl, iIndic)
                    sUrl = sUrl.Remove(0, iIndic)
                Else
                    ' A path ("/") must follow the host. Without one, Left throws and the call
                    ' returns UNKNOWN_ERROR before anything is sent.
                    iIndic = sUrl.IndexOf("/")
                    sProtocol = "http://" & Left(sUrl, iIndic)
                    sUrl = sUrl.Remove(0, iIndic)
                End If

                '3._ PROTOCOLO Y URL
                AddMessageField(sProtocol, sProtocol.Length)

                '4._ Separador de campo de datos:
                AddFieldSeparator()

                '5._ resto de la url:
                AddMessageField(sUrl, sUrl.Length)

                '6._ Separador de campo de datos:
                AddFieldSeparator()

                '7._ PUERTO 
                AddMessageField(sPort, sPort.Length)
            End If

            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(3000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            lReturnValue = GetLastCommError()

        Catch e As Exception
            lReturnValue = UNKNOWN_ERROR
        End Try

        Return lReturnValue
    End Function

#End Region

#Region "Interface de alto nivel\Establecer Clave"
    ''' <summary>
    ''' EstablecerClave , comando [ ¸ ]
    ''' </summary>
    ''' <returns>
    ''' --
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' EstablecerClave , comando [ ¸ ]
    ''' </remarks>
    ''' <history>
    ''' 28/06/2016   Se implementa
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function EstablecerClave(ByVal sKey As String) As UInt16
        Dim lReturnValue As UInt16

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField(Chr(184), 1)

            '2._ Separador de campo de datos:
            AddFieldSeparator()

            '3._ Clave:
            AddMessageField(sKey, sKey.Length)


            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(3000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                ' The key goes as one field after the separator, with no check on its content or
                ' length. Nothing for sKey throws at .Length, and the call returns UNKNOWN_ERROR.
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            lReturnValue = GetLastCommError()

        Catch e As Exception
            lReturnValue = UNKNOWN_ERROR
        End Try

        Return lReturnValue
    End Function
#End Region

#Region "Interface de alto nivel\Actualizar Firmware"

    ''' <summary>
    ''' ActualizarFw , comando [ ¾ ]
    ''' </summary>
    ''' <param name="sFwName"></param>
    ''' <returns></returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' ActualizarFw , comando [ ¾ ]
    ''' </remarks>
    ''' <history>
    ''' 05/07/2016   Se implementa
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function ActualizarFw(ByVal sFwName) As UInt16
        Dim lReturnValue As UInt16

        Try

            'Inicializamos una nueva Secuencia de comando
            NewMessage()

            'Construimos la secuencia de comando
            '1._ Código de comando:
            AddMessageField(Chr(190), 1)

            '2._ Separador de campo de datos:
            AddFieldSeparator()

            '3._ Nombre del firmware:
            Dim sNombreFwUp As String = sFwName
            ' sFwName has no declared type, so it is an Object and Length is resolved at run time.
            ' A value without Length throws, and the call returns UNKNOWN_ERROR.
            AddMessageField(sNombreFwUp, sFwName.Length)

            'Enviamos comando Serial
            '=======================================================
            lReturnValue = SendSerialMessage(90000)

            'Verificamos si hay error al enviar el comando.
            If lReturnValue Then
                Return lReturnValue
            End If

            'Esperamos la respuesta del comando.
            Do
                lReturnValue = GetCommunicationState()
            Loop While lReturnValue = PORT_IDLE

            lReturnValue = GetLastCommError()

        Catch e As Exception
            lReturnValue = UNKNOWN_ERROR
        End Try

        Return lReturnValue
    End Function
#End Region

#End Region

#End Region

#Region "Funciones Privadas/Publicas Internas"

    ''' <summary>
    ''' Preocesa una cadena de caracteres verificando el tamaño , de ser superior 
    '''   lo secciona en fragmentos con tamaño menor a 48 y los menores lo deja 
    '''   un una lista de tamaño 48.
    ''' </summary>
    ''' <param name="input"></param>
    ''' <param name="lineLength"></param>
    ''' <returns>List(Of String)</returns>
    ''' -----------------------------------------------------------------------------
    ''' <remarks>
    ''' SplitStringByLength
    ''' </remarks>
    ''' <history>
    ''' 05/03/2011 Método incorporado.
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function SplitStringByLength(ByVal input As String, ByVal lineLength As Integer) As List(Of String)
        Dim lista As New List(Of String)
        Dim init As Integer


        ' lineLength must be greater than zero, because with zero the loop never advances.
        ' Example: 100 characters with lineLength 48 give pieces of 48, 48 and 4. An empty input
        ' gives an empty list.
        For init = 0 To input.Length - 1 Step lineLength
            If init + lineLength <= input.Length Then
                lista.Add(input.Substring(init, lineLength))
            Else
                lista.Add(input.Substring(init))
            End If
        Next
        Return lista
    End Function

#End Region


End Class
