Partial Public Class FenvalixComClass

#Region "Declaración de constantes de funciones"


#End Region

#Region "Declaración e inicialización de estructuras"

    'Declaración Estructura que maneja el método obtener Datos de Serialización
    'Declaración Estructura que maneja el método obtener Fecha Hora
    'Declaración Estructura que maneja el método obtener Ancho de Carro
    'Declaración Estructura que maneja el método obtener Datos de fiscalizacion
    'Declaración Estructura que maneja el método obtener Líneas de encabezado
    'Declaración Estructura que maneja el método obtener Info SD

#End Region

#Region "Funciones que incluye la clase"

    ''' <summary>
    ''' Obtiene la serial fiscal, serial printer, serial kit y serial de la máquina fiscal y la placa integrada
    ''' </summary>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ObtenerDatosSerializacion() As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Dim szValor As Byte()
        ' ReDim with upper bound &H100 gives 257 bytes. The clears below reset the first 256 of
        ' them.
        ReDim szValor(&H100)
        Dim ibytes As Integer = 0
        Try
            NewMessage()
            ' """" is a single double-quote character, used as the one-character command code.
            AddMessageField("""", 1)

            State = SendSerialMessage()

            ' A non-zero send status is returned as is, and the result structure keeps its
            ' previous values.
            If State <> 0 Then Return State

            ' This busy-polls with no sleep or timeout. It returns only once the communication
            ' state is no longer PORT_IDLE.
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE

            ' Response fields are read only when the last communication error is 0. Otherwise the
            ' structure is left as it was.
            uiResult = GetLastCommError()
            If uiResult = 0 Then
                'Serial fiscal como string ASCII
                GetResponseField(szValor, ibytes, 1)
                ' Trim(Char.MinValue) strips the NUL padding of the buffer, then Trim removes
                ' surrounding spaces.
                pRetornoObtenerDatosSerializacion.sSerialFiscal = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
                ' The buffer is reused, so it is cleared between fields. Without this, a shorter
                ' field would be followed by bytes of the previous one.
                Array.Clear(szValor, 0, &H100)

                'Serial printer como string ASCII
                GetResponseField(szValor, ibytes, 2)
                pRetornoObtenerDatosSerializacion.sSerialPrinter = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
                Array.Clear(szValor, 0, &H100)

                'Serial kit como string ASCII
                GetResponseField(szValor, ibytes, 3)
                pRetornoObtenerDatosSerializacion.sSerialKit = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
                Array.Clear(szValor, 0, &H100)

                'Serial maquina ASCII
                GetResponseField(szValor, ibytes, 4)
                pRetornoObtenerDatosSerializacion.sSerialMa = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
                Array.Clear(szValor, 0, &H100)

                'Serial maquina fiscal
                GetResponseField(szValor, ibytes, 5)
                pRetornoObtenerDatosSerializacion.sSerialMf = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
            End If
        Catch ex As Exception
            ' Any exception becomes UNKNOWN_ERROR. Fields already assigned before it keep their
            ' new values, so the structure can be partly updated.
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Configura la fecha y hora de la máquina fiscal
    ''' </summary>
    ''' <param name="sFecha">Fecha en formato de 8 carácteres. Ejemplo: 22062017</param>
    ''' <param name="sHora">Hora en formato de 4 carácteres. Ejemplo: 1432</param>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ConfigurarFechaHora(ByVal sFecha As String, ByVal sHora As String) As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Try
            NewMessage()
            'Protocolo
            AddMessageField("C", 1)
            'Fecha
            AddMessageField(sFecha, 8)
            'Hora
            AddMessageField(sHora, 4)

            State = SendSerialMessage()

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Retornamos el estado de la comunicacion
            uiResult = GetLastCommError()
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Obtiene la fecha y hora de la máquina fiscal
    ''' </summary>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ObtenerFechaHora() As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Dim szValor As Byte()
        ' This gives 17 bytes, enough for the 12 date and time characters.
        ReDim szValor(16)
        Dim ibytes As Integer = 0
        Try
            NewMessage()
            'Protocolo
            AddMessageField("f", 1)

            State = SendSerialMessage()

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Obtenemos el estado del resultado de la comunicacion
            uiResult = GetLastCommError()
            If uiResult = 0 Then
                'Fecha como string codificado como ASCII
                GetResponseField(szValor, ibytes, 1)
                ' Date and time come back in a single field. The first 8 chars are the date and
                ' the last 4 the time, e.g. "220620171432" gives "22062017" and "1432". With 8
                ' bytes or fewer, both values keep whatever the previous call stored.
                If ibytes > 8 Then
                    pRetornoObtenerFechaHora.sFecha = Left(Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue)), 8)
                    pRetornoObtenerFechaHora.sHora = Right(Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue)), 4)
                End If

            End If
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Obtiene el ancho de la máquina fiscal
    ''' </summary>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ObtenerAnchoCarro() As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Dim szValor As Byte()
        ReDim szValor(16)
        Dim ibytes As Integer = 0
        Try
            NewMessage()
            'Protocolo
            AddMessageField("J", 1)

            State = SendSerialMessage()

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Obtenemos el estado del resultado de la comunicacion
            uiResult = GetLastCommError()
            If uiResult = 0 Then
                'Ancho carro como string codificado como ASCII
                GetResponseField(szValor, ibytes, 1)
                ' On a non-numeric width, TryParse sets uiCW to 0 and the call still reports the
                ' device status.
                UInteger.TryParse(Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue)), pRetornoObtenerAnchoCarro.uiCW)
            End If
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

#Region "Funciones falsas para que el parser las detecte"

    ''' <summary>
    ''' Configura el nombre del contribuyente, dirección fiscal y rif, y las tasas máximas de la máquina fiscal.
    ''' </summary>
    ''' <param name="sRazonSocialContribuyente">Nombre del contribuyente que va en la factura</param>
    ''' <param name="sDireccionFiscalContribuyente">Dirección del contribuyente que va en la factura</param>
    ''' <param name="sRifContribuyente">RIF del contribuyente</param>
    ''' <param name="usTasa1">Tasa máxima del IVA</param>
    ''' <param name="usTasa2">Segunda tasa máxima</param>
    ''' <param name="usTasa3">Tercera tasa máxima</param>
    ''' <returns>INVALID_FUNCTION</returns>
    ''' <remarks></remarks>
    Public Function ConfigurarDatosFiscalizacion(ByVal sRazonSocialContribuyente As String, ByVal sDireccionFiscalContribuyente As String, ByVal sRifContribuyente As String, ByVal usTasa1 As UShort, ByVal usTasa2 As UShort, ByVal usTasa3 As UShort, Optional uiKey As UInteger = 0) As UInteger
        ' This sends nothing to the device and ignores every parameter, including uiKey. It always
        ' returns INVALID_FUNCTION.
        Return INVALID_FUNCTION
    End Function

    ''' <summary>
    ''' Configura el rif del contribuyente. A Windows no llega esta función sino las funciones propias
    ''' </summary>
    ''' <param name="sRifContribuyente">Rif del contribuyente con formato Jddddddddd</param>
    ''' <returns>INVALID_FUNCTION</returns>
    ''' <remarks></remarks>
    Public Function ConfigurarRif(ByVal sRifContribuyente As String, Optional uiKey As UInteger = 0) As UInteger
        ' This sends nothing and always returns INVALID_FUNCTION, whatever RIF is passed.
        Return INVALID_FUNCTION
    End Function

#End Region

    ''' <summary>
    ''' Obtiene los datos de configuración de fiscalización de la máquina fiscal
    ''' </summary>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ObtenerDatosFiscalizacion() As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Dim szValor As Byte()
        ' This gives 513 bytes, and each clear below covers them all.
        ReDim szValor(512)
        Dim ibytes As Integer = 0
        Try
            NewMessage()
            AddMessageField("&", 1)

            State = SendSerialMessage()

            If State <> 0 Then Return State

            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE

            uiResult = GetLastCommError()
            If uiResult = 0 Then
                'Razón Social
                GetResponseField(szValor, ibytes, 1)
                ' An empty field leaves the value stored by an earlier call in place.
                If ibytes > 0 Then
                    pRetornoObtenerDatosFiscalizacion.sRazonSocialContribuyente = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
                End If
                Array.Clear(szValor, 0, szValor.Length)

                'Direccion fiscal
                GetResponseField(szValor, ibytes, 2)
                If ibytes > 0 Then
                    pRetornoObtenerDatosFiscalizacion.sDireccionFiscalContribuyente = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
                End If
                Array.Clear(szValor, 0, szValor.Length)

                'Rif
                GetResponseField(szValor, ibytes, 3)
                If ibytes > 0 Then
                    pRetornoObtenerDatosFiscalizacion.sRifContribuyente = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
                End If
                Array.Clear(szValor, 0, szValor.Length)

                'Tasa1
                GetResponseField(szValor, ibytes, 4)
                If ibytes > 0 Then
                    ' A rate that is not a number in 0 to 65535 is stored as 0 instead of failing
                    ' the whole call.
                    Try
                        pRetornoObtenerDatosFiscalizacion.usTasa1 = Convert.ToUInt16(Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue)))
                    Catch ex As Exception
                        pRetornoObtenerDatosFiscalizacion.usTasa1 = 0
                    End Try
                End If
                Array.Clear(szValor, 0, szValor.Length)

                'Tasa2
                GetResponseField(szValor, ibytes, 5)
                If ibytes > 0 Then
                    Try
                        pRetornoObtenerDatosFiscalizacion.usTasa2 = Convert.ToUInt16(Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue)))
                    Catch ex As Exception
                        pRetornoObtenerDatosFiscalizacion.usTasa2 = 0
                    End Try
                End If
                Array.Clear(szValor, 0, szValor.Length)
                'Tasa3
                GetResponseField(szValor, ibytes, 6)
                If ibytes > 0 Then
                    Try
                        pRetornoObtenerDatosFiscalizacion.usTasa3 = Convert.ToUInt16(Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue)))
                    Catch ex As Exception
                        pRetornoObtenerDatosFiscalizacion.usTasa3 = 0
                    End Try
                End If
            End If
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Configura las líneas de encabezado de la impresora, 
    ''' </summary>
    ''' <param name="usNumLinea">Número de línea siendo el valor máximo 8 y el mínimo 1</param>
    ''' <param name="sTexto">Texto o leyenda a colocar en la línea indicada, ancho máximo 40 carácteres</param>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ConfigurarLineasEncabezado(ByVal usNumLinea As UShort, ByVal sTexto As String) As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Dim szValor As Byte()
        ReDim szValor(16)
        Dim ibytes As Integer = 0
        Dim sOutString As String = Space(Len(sTexto))

        ' The substituted text is only used when sTexto is non-empty. An empty text takes the
        ' placeholder path below.
        CharSubstitution(sTexto, sOutString)

        Try
            ' The width is read from field 6 of the "!" response. It is only used to pad the
            ' placeholder sent for an empty text.
            Dim usAnchoLinea As Integer = 0
            NewMessage()
            AddMessageField("!", 1)

            State = SendSerialMessage()

            If State <> 0 Then Return State

            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE

            uiResult = GetLastCommError()
            If uiResult = 0 Then
                GetResponseField(szValor, ibytes, 6)
                If ibytes > 0 Then
                    usAnchoLinea = Convert.ToUInt16(Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue)))
                Else
                    uiResult = UNKNOWN_ERROR
                End If
            Else
                uiResult = UNKNOWN_ERROR
            End If

            ' This runs even when the width query set uiResult to UNKNOWN_ERROR. The status
            ' returned at the end comes only from the exchange for this command.
            NewMessage()
            AddMessageField("F", 1)
            ' The field length is 1, so only a single-digit line number is sent whole.
            AddMessageField(usNumLinea.ToString, 1) ' Número de línea a configurar
            AddMessageField("1", 1) ' Indica linea de encabezado

            If String.IsNullOrEmpty(sTexto) Then
                ' An empty text becomes ";;;" padded with spaces to the width read above. For a
                ' width of 40 that is ";;;" plus 37 spaces, 40 characters in all. If the width
                ' query failed, usAnchoLinea is still 0, Space(-3) throws, and the catch returns
                ' UNKNOWN_ERROR.
                AddMessageField(";;;" & Space(usAnchoLinea - 3), usAnchoLinea)
            Else
                AddMessageField(sOutString, sOutString.Length)
            End If

            ' This passes 5000 to SendSerialMessage, where the read commands use its default.
            State = SendSerialMessage(5000)

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Retornamos el estado de la comunicacion
            uiResult = GetLastCommError()
        Catch ex As Exception
            ' An exception here returns UNKNOWN_ERROR, as in the other methods. That includes a
            ' failed width conversion and the Space(-3) case.
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Obtiene las líneas de encabezado 
    ''' </summary>
    ''' <param name="usNumLinea">Número de línea de la que se va a obtener el texto</param>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ObtenerLineasEncabezado(ByVal usNumLinea As UShort) As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Dim szValor As Byte()
        ReDim szValor(&H80)
        Dim ibytes As Integer = 0
        Try
            NewMessage()
            'Protocolo
            AddMessageField("(", 1)
            'Numero de linea
            AddMessageField(usNumLinea.ToString, Len(usNumLinea.ToString))
            ' "1" selects a header line, matching the selector sent with "F" in
            ' ConfigurarLineasEncabezado.
            AddMessageField("1", 1)

            State = SendSerialMessage()

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Obtenemos el estado del resultado de la comunicacion
            uiResult = GetLastCommError()
            If uiResult = 0 Then
                'Texto de la línea como string ASCII
                GetResponseField(szValor, ibytes, 1)
                ' The line text is taken from field 1 of the response. On a failed exchange sLinea
                ' keeps its previous value.
                pRetornoObtenerLineasEncabezado.sLinea = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
            End If
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Configura las líneas de cola de la impresora, 
    ''' </summary>
    ''' <param name="usNumLinea">Número de línea siendo el valor máximo 8 y el mínimo 1</param>
    ''' <param name="sTexto">Texto o leyenda a colocar en la línea indicada, ancho máximo 40 carácteres</param>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ConfigurarLineasCola(ByVal usNumLinea As UShort, ByVal sTexto As String) As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Dim szValor As Byte()
        ReDim szValor(16)
        Dim ibytes As Integer = 0
        Dim sOutString As String = Space(Len(sTexto))

        CharSubstitution(sTexto, sOutString)

        Try
            Dim usAnchoLinea As Integer = 0
            NewMessage()
            ' This is the same width query as in ConfigurarLineasEncabezado. A failure here leads
            ' to the same placeholder and return behaviour.
            AddMessageField("!", 1)

            State = SendSerialMessage()

            If State <> 0 Then Return State

            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE

            uiResult = GetLastCommError()
            If uiResult = 0 Then
                GetResponseField(szValor, ibytes, 6)
                If ibytes > 0 Then
                    usAnchoLinea = Convert.ToUInt16(Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue)))
                Else
                    uiResult = UNKNOWN_ERROR
                End If
            Else
                uiResult = UNKNOWN_ERROR
            End If

            NewMessage()
            AddMessageField("F", 1)
            AddMessageField(usNumLinea.ToString, 1) ' Número de línea a configurar
            AddMessageField("0", 1) ' Indica linea de cola

            If String.IsNullOrEmpty(sTexto) Then
                AddMessageField(";;;" & Space(usAnchoLinea - 3), usAnchoLinea)
            Else
                AddMessageField(sOutString, sOutString.Length)
            End If

            State = SendSerialMessage(5000)

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Retornamos el estado de la comunicacion
            uiResult = GetLastCommError()
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    'Obtener Lineas de Cola
    Public Function ObtenerLineasCola(ByVal usNumLinea As UShort) As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Dim szValor As Byte()
        ReDim szValor(&H80)
        Dim ibytes As Integer = 0
        Try
            NewMessage()
            'Protocolo
            AddMessageField("(", 1)
            'Numero de linea
            AddMessageField(usNumLinea.ToString, Len(usNumLinea.ToString))
            ' "0" selects a tail line, matching the selector sent with "F" in
            ' ConfigurarLineasCola.
            AddMessageField("0", 1)

            State = SendSerialMessage()

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Obtenemos el estado del resultado de la comunicacion
            uiResult = GetLastCommError()
            If uiResult = 0 Then
                'Texto de la línea como string ASCII
                GetResponseField(szValor, ibytes, 1)
                ' Tail text is stored apart from header text, in pRetornoObtenerLineasCola.
                pRetornoObtenerLineasCola.sLinea = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))
            End If
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Configura la fuente de impresión
    ''' </summary>
    ''' <param name="bFuente">Número de fuente. Se encuentra entre 1 y 9 en la TMU950</param>
    ''' <param name="bAnchoCarro">Ancho del carro que se va a utilizar. Por defecto esta en 0 para la TMU950</param>
    ''' <param name="bTamPapel">Tamaño en el cual se encuentra conectad el papel. Por defecto esta en 0 para la TMU950 </param>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ConfigurarFuente(ByVal bFuente As Byte, Optional ByVal bAnchoCarro As Byte = 0, Optional ByVal bTamPapel As Byte = 0) As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Try
            NewMessage()
            'Protocolo
            AddMessageField(":", 1)
            'Tamaño fuente
            AddMessageField(bFuente.ToString, Len(bFuente.ToString))
            'Ancho del Carro
            AddMessageField(bAnchoCarro.ToString, Len(bAnchoCarro.ToString))
            'Tamaño del papel
            AddMessageField(bTamPapel.ToString, Len(bTamPapel.ToString))

            ' The send status is not checked here, unlike the other commands. Polling always
            ' follows and the result comes only from GetLastCommError.
            State = SendSerialMessage()

            ' Comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Obtenemos el estado del resultado de la comunicacion
            uiResult = GetLastCommError()
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Función falsa
    ''' </summary>
    ''' <returns>INVALID_FUNCTION</returns>
    ''' <remarks></remarks>
    Public Function ObtenerFuente() As UInteger
        ' This sends nothing and always returns INVALID_FUNCTION.
        Return INVALID_FUNCTION
    End Function

    ''' <summary>
    ''' Obtiene la información de una unidad de almacenamiento
    ''' </summary>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function ObtenerInfoSD() As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Dim szValor As Byte()
        ReDim szValor(&H80)
        Dim ibytes As Integer = 0
        Dim sResponse As String
        Try
            NewMessage()
            AddMessageField("g", 1)

            State = SendSerialMessage()
            If State <> 0 Then Return State

            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE

            uiResult = GetLastCommError()
            If uiResult = 0 Then
                GetResponseField(szValor, ibytes, 1)
                ' The response is a fixed-layout string: 10 chars serial, 16 chars RIF, 4 digits
                ' ID, 3 digits space, then the size text from index 33. If the trimmed string is
                ' shorter than an offset, Substring throws and the method returns UNKNOWN_ERROR.
                If ibytes > 33 Then
                    sResponse = Trim(System.Text.Encoding.ASCII.GetString(szValor).Trim(Char.MinValue))

                    pRetornoObtenerInfoSD.sSerial = sResponse.Substring(0, 10)
                    pRetornoObtenerInfoSD.sRif = sResponse.Substring(10, 16)
                    ' TryParse stores 0 when the digits do not parse, so uiID and uiEspacio read 0
                    ' on malformed input rather than failing the call.
                    UInteger.TryParse(sResponse.Substring(26, 4), pRetornoObtenerInfoSD.uiID)
                    UInteger.TryParse(sResponse.Substring(30, 3), pRetornoObtenerInfoSD.uiEspacio)
                    pRetornoObtenerInfoSD.sTamaño = sResponse.Substring(33).Trim()
                End If
            End If
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Permite reiniciar el servicio de comunicación serial con el firmware de la máquina fiscal
    ''' </summary>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function Reset() As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Try
            NewMessage()
            'Protocolo
            AddMessageField("b", 1)

            State = SendSerialMessage()

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Obtenemos el estado del resultado de la comunicacion
            uiResult = GetLastCommError()
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Permite imprimir una línea en blanco
    ''' </summary>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks></remarks>
    Public Function AvanzarLinea() As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Try
            NewMessage()
            'Protocolo
            AddMessageField("U", 1)

            State = SendSerialMessage()

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Obtenemos el estado del resultado de la comunicacion
            uiResult = GetLastCommError()
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

    ''' <summary>
    ''' Función que permite abrir cajón de dinero
    ''' </summary>
    ''' <param name="bCajon">Número de cajón a abrir</param>
    ''' <returns>El estatus de la ejecución</returns>
    ''' <remarks>Recordar que se debe hacer la diferencia entre cajon de 2 pines vs 4 pines</remarks>
    Public Function AbrirCajonDinero(ByVal bCajon As Byte) As UInteger
        Dim uiResult As UInteger
        Dim State As UInteger
        Try
            NewMessage()
            'Protocolo
            AddMessageField("]", 1)
            'Número de cajón
            AddMessageField(bCajon.ToString, 1)

            State = SendSerialMessage()

            ' Si hubiera error de comunicacion, retornamos el codigo de error
            If State <> 0 Then Return State

            ' Si la comunicacion fue exitosa, comenzamos a verificar el status
            Do
                State = GetCommunicationState()
            Loop While State = PORT_IDLE
            ' Obtenemos el estado del resultado de la comunicacion
            uiResult = GetLastCommError()
        Catch ex As Exception
            uiResult = UNKNOWN_ERROR
        End Try
        Return uiResult
    End Function

#End Region

End Class
