' Wraps the fiscal printer library fenvalix3fpi.dll in a COM-visible class, so that COM clients
' can open a serial port, send one-character commands and read the parsed replies. Each command
' method follows the same order. NewMessage starts the request and AddMessageField adds the
' command letter. SendSerialMessage transmits it, and a loop then polls GetCommunicationState
' until it stops reporting PORT_IDLE. GetLastCommError gives the outcome, and reply fields are
' copied into a private Retorno structure only on SUCCESS. Those structures are instance state
' that the read-only Retorno properties expose, so a caller should run a command and check its
' return code before reading the matching property.
Imports System.Runtime.InteropServices

<ComClass("80c0eec6-538f-4da1-870a-9943ef4de65c", "50794679-686e-46c0-9d1a-64172e3da0de", "43d7daab-a587-439f-b9f0-460733fb705a")>
Public Partial Class FenvalixComClass

    ' HISTORIAL DE VERSIONES
    Const CLASS_VERSION_H As String = "1"                   ' Versión de Fecha
    Const CLASS_VERSION_L As String = "15"                  ' Versión de Modificaciones
    Const CLASS_NAME As String = "VMAXCOM.DLL"
    Const CLASS_COUNTRY_CODE As String = "058"
    ' Constants defined in FENVALIX3FPI
    Const STX As Char = Chr(&H2)
    Const ETX As Char = Chr(&H3)
    Const ACK As Char = Chr(&H6)
    Const NAK As Char = Chr(&H15)
    Const ESC As Char = Chr(&H1B)
    Const FS As Char = Chr(&H1C)

    'Valor que retornan todos o la mayoria de los comando
    Const SUCCESS As UInt32 = &H0
    Const INVALID_RESP_LENGTH As UInt32 = &H1001
    ''' <summary>
    ''' AbrirPuerto returns INVALID_PARAM for an empty or unrecognised port string, before the
    ''' library is called.
    ''' </summary>
    Const INVALID_PARAM As UInt32 = &H1002
    Const INVALID_FUNCTION As UInt32 = &HFFFE
    ''' <summary>
    ''' The wrappers return UNKNOWN_ERROR whenever they catch a managed exception, such as a failed
    ''' number conversion or a library call that throws, so callers get a code instead of an
    ''' exception.
    ''' </summary>
    Const UNKNOWN_ERROR As UInt32 = &HFFFF

    ' Valores especificos que retorna GetCommunicationState de la DLL
    Const PORT_IDLE As UInt32 = &H2

    ' Actualiza las variables de retorno
    Dim pRetornoStatus As stRetornoStatus
    ''' <summary>
    ''' These structures hold the results that command methods write and the Retorno properties
    ''' read. For example, ObtenerEstado writes pRetornoStatus and RetornoObtenerEstado returns it.
    ''' Each object keeps its own copies.
    ''' </summary>
    Dim pRetornoUltimoCodigoRespuesta As stRetornoUltimoCodigoRespuesta
    Dim pRetornoStatusImpresora As stRetornoStatusImpresora
    Dim pRetornoObtenerVersionFirmware As stRetornoObtenerVersionFirmware
    Dim pRetornoObtenerCaracteristicasFirmware As stRetornoObtenerCaracteristicasFirmware
    Dim pRetornoObtenerDatosSerializacion As stRetornoObtenerDatosSerializacion
    Dim pRetornoObtenerFechaHora As stRetornoObtenerFechaHora
    Dim pRetornoObtenerAnchoCarro As stRetornoObtenerAnchoCarro
    Dim pRetornoObtenerDatosFiscalizacion As stRetornoObtenerDatosFiscalizacion
    Dim pRetornoObtenerLineasEncabezado As stRetornoObtenerLineas
    Dim pRetornoObtenerLineasCola As stRetornoObtenerLineas
    Dim pRetornoObtenerInfoSD As stRetornoObtenerInfoSD
    Dim pRetornoAbrirFactura As stRetornoAbrirFactura
    Dim pRetornoMF As stRetornoMF
    Dim pRetornoMF2 As stRetornoMF2
    Dim pRetornoMI As stRetornoMI
    Dim pRetornoContadores As stRetornoContadores
    Dim pRetornoSubtotal As stRetornoSubtotal
    Dim pRetornoObtenerInfoVcom As stRetornoObtenerInfoVcom
    Dim pRetornoObtenerInfoRed As stRetornoObtenerInfoRed
    Dim pRetornoObtenerEstadoConexion As stRetornoObtenerEstadoConexion
    Dim pRetornoObtenerUrl As stRetornoObtenerUrl
    Dim pRetornoObtenerListaRedes As stRetornoObtenerListaRedes
    Dim pRetornoSubtotalT As stRetornoSubtotalT
    Dim pRetornoTasaDivisa As stRetornoTasaDivisa

    'Declaración de métodos de la DLL
    'Common Commands
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
    EntryPoint:="GetApiVersion")> _
    Private Shared Sub GetApiVersion(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef szVersion As String)
    End Sub
    ''' <summary>
    ''' Takes the port number as a 16-bit value plus a baud rate; AbrirPuerto always passes 9600.
    ''' </summary>
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="OpenSerialPort")> _
    Private Shared Function OpenSerialPort(ByVal wSerialPort As UInt16, ByVal dwBaudRate As UInt32) As UInt32
    End Function
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="CloseSerialPort")> _
    Private Shared Function CloseSerialPort() As UInt32
    End Function
    ''' <summary>
    ''' Each command method calls this before adding fields, so each request is built from a fresh
    ''' start.
    ''' </summary>
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="NewMessage")> _
    Private Shared Sub NewMessage()
    End Sub
    ''' <summary>
    ''' VBByRefStr passes the VB string by reference as an ANSI buffer, and the length argument
    ''' tells the library how many characters to take: 1 for each command letter used here.
    ''' </summary>
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="AddMessageField")> _
    Private Shared Function AddMessageField(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef szField As String, ByVal lFieldLength As UInt32) As UInt32
    End Function
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="AddFieldSeparator")> _
    Private Shared Function AddFieldSeparator() As UInt32
    End Function
    ''' <summary>
    ''' The timeout defaults to 500 when omitted, and every call shown uses that default. Callers
    ''' check its return before polling and hand back any non-SUCCESS value unchanged.
    ''' </summary>
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="SendSerialMessage")> _
    Private Shared Function SendSerialMessage(Optional ByVal timeout As Integer = 500) As UInt32
    End Function
    ''' <summary>
    ''' Command methods call this repeatedly, without any pause, for as long as it returns
    ''' PORT_IDLE, and they go on as soon as it returns any other value.
    ''' </summary>
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="GetCommunicationState")> _
    Private Shared Function GetCommunicationState() As UInt32
    End Function
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="GetLastCommError")> _
    Private Shared Function GetLastCommError() As UInt32
    End Function
    ''' <summary>
    ''' The library writes the requested reply field into the caller's byte array and reports its
    ''' length through lFieldLength. The callers here size the array themselves and number fields
    ''' from 1.
    ''' </summary>
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="GetResponseField")> _
    Private Shared Function GetResponseField(ByVal szField As Byte(), ByRef lFieldLength As UInt32, ByVal lAnswerField As UInt32) As UInt32
    End Function
    ''' <summary>
    ''' Copies lLength raw reply bytes, starting at lIndex, into the array. ObtenerEstado uses it
    ''' because it reads its status bytes by position rather than as text fields.
    ''' </summary>
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
EntryPoint:="GetResponseBytes")> _
    Private Shared Function GetResponseBytes(ByVal szField As Byte(), ByVal lIndex As UInt32, ByVal lLength As UInt32) As UInt32
    End Function
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="GetSentFrame")> _
    Private Shared Function GetSentFrame(ByVal szFrame As Byte(), ByRef lFrameLength As UInt32) As UInt32
    End Function
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
   EntryPoint:="GetReceivedFrame")> _
    Private Shared Function GetReceivedFrame(ByVal szFrame As Byte(), ByRef lFrameLength As UInt32) As UInt32
    End Function
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
EntryPoint:="CheckRegistryKeyExistance")> _
    Private Shared Function CheckRegistryKeyExistance(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef szVersion As String) As Boolean
    End Function
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
EntryPoint:="CharSubstitution")> _
    Private Shared Sub CharSubstitution(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef szInString As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef szOutString As String)
    End Sub
    <DllImport("fenvalix3fpi.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, _
EntryPoint:="Fletcher16")> _
    Private Shared Function Fletcher16(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef szField As String, ByVal lFieldLength As UInt32, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef parm As String) As UInt16
    End Function

    ' constants of class id.
    Public Const ClassId As String = "80c0eec6-538f-4da1-870a-9943ef4de65c"
    ''' <summary>
    ''' These repeat, in the same order, the class, interface and events GUIDs given to the ComClass
    ''' attribute, and they must stay identical to them. Changing them changes the identity that COM
    ''' clients use to create the class.
    ''' </summary>
    Public Const InterfaceId As String = "50794679-686e-46c0-9d1a-64172e3da0de"
    Public Const EventsId As String = "43d7daab-a587-439f-b9f0-460733fb705a"

    'Funciones para obtener datos de retorno
    Public ReadOnly Property RetornoObtenerEstado() As stRetornoStatus
        Get
            ' Returns the status that ObtenerEstado fills only when its exchange succeeds. After a
            ' failed call it still holds the previous reply, or default values if no call has
            ' succeeded yet.
            RetornoObtenerEstado = pRetornoStatus
        End Get
    End Property

    Public ReadOnly Property RetornoUltimoCodigoRespuesta() As stRetornoUltimoCodigoRespuesta
        Get
            RetornoUltimoCodigoRespuesta = pRetornoUltimoCodigoRespuesta
        End Get
    End Property

    Public ReadOnly Property RetornoStatusImpresora() As stRetornoStatusImpresora
        Get
            ' Filled by ObtenerEstadoImpresora, and only when its exchange succeeds.
            RetornoStatusImpresora = pRetornoStatusImpresora
        End Get
    End Property
    Public ReadOnly Property RetornoVersionFirmware() As stRetornoObtenerVersionFirmware
        Get
            ' Filled by ObtenerVersionFirmware, and only when its exchange succeeds.
            RetornoVersionFirmware = pRetornoObtenerVersionFirmware
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerCaracteristicasFirmware() As stRetornoObtenerCaracteristicasFirmware
        Get
            ' Filled field by field by ObtenerCaracteristicasFirmware; a field that comes back
            ' empty keeps its earlier value here.
            RetornoObtenerCaracteristicasFirmware = pRetornoObtenerCaracteristicasFirmware
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerDatosSerializacion() As stRetornoObtenerDatosSerializacion
        Get
            RetornoObtenerDatosSerializacion = pRetornoObtenerDatosSerializacion
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerFechaHora() As stRetornoObtenerFechaHora
        Get
            RetornoObtenerFechaHora = pRetornoObtenerFechaHora
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerDatosFiscalizacion() As stRetornoObtenerDatosFiscalizacion
        Get
            RetornoObtenerDatosFiscalizacion = pRetornoObtenerDatosFiscalizacion
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerLineasEncabezado() As stRetornoObtenerLineas
        Get
            RetornoObtenerLineasEncabezado = pRetornoObtenerLineasEncabezado
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerLineasCola() As stRetornoObtenerLineas
        Get
            RetornoObtenerLineasCola = pRetornoObtenerLineasCola
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerInfoSD() As stRetornoObtenerInfoSD
        Get
            RetornoObtenerInfoSD = pRetornoObtenerInfoSD
        End Get
    End Property

    Public ReadOnly Property RetornoAbrirFactura() As stRetornoAbrirFactura
        Get
            RetornoAbrirFactura = pRetornoAbrirFactura
        End Get
    End Property

    Public ReadOnly Property RetornoMF() As stRetornoMF
        Get
            RetornoMF = pRetornoMF
        End Get
    End Property

    Public ReadOnly Property RetornoMF2() As stRetornoMF2
        Get
            RetornoMF2 = pRetornoMF2
        End Get
    End Property

    Public ReadOnly Property RetornoMI() As stRetornoMI
        Get
            RetornoMI = pRetornoMI
        End Get
    End Property

    Public ReadOnly Property RetornoContadores() As stRetornoContadores
        Get
            RetornoContadores = pRetornoContadores
        End Get
    End Property

    Public ReadOnly Property RetornoSubtotal() As stRetornoSubtotal
        Get
            RetornoSubtotal = pRetornoSubtotal
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerInfoVcom() As stRetornoObtenerInfoVcom
        Get
            RetornoObtenerInfoVcom = pRetornoObtenerInfoVcom
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerInfoRed() As stRetornoObtenerInfoRed
        Get
            RetornoObtenerInfoRed = pRetornoObtenerInfoRed
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerEstadoConexion() As stRetornoObtenerEstadoConexion
        Get
            RetornoObtenerEstadoConexion = pRetornoObtenerEstadoConexion
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerUrl() As stRetornoObtenerUrl
        Get
            RetornoObtenerUrl = pRetornoObtenerUrl
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerListaRedes() As stRetornoObtenerListaRedes
        Get
            RetornoObtenerListaRedes = pRetornoObtenerListaRedes
        End Get
    End Property

    Public ReadOnly Property RetornoSubtotalT() As stRetornoSubtotalT
        Get
            RetornoSubtotalT = pRetornoSubtotalT
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerAnchoCarro() As stRetornoObtenerAnchoCarro
        Get
            RetornoObtenerAnchoCarro = pRetornoObtenerAnchoCarro
        End Get
    End Property

    Public ReadOnly Property RetornoObtenerTasaDivisa() As stRetornoTasaDivisa
        Get
            RetornoObtenerTasaDivisa = pRetornoTasaDivisa
        End Get
    End Property

    'Definición del Constructor de la Clase
    Public Sub New()
        ' A public constructor without parameters is what lets COM clients create the class. It
        ' does no setup, so the reply structures start at their default values.
        MyBase.New()

    End Sub

    ''Funciones del Driver
    'OBTENER VERSION DE LA CLASE
    Public Sub GetVersion(ByRef sVersion As String)
        ' Builds the wrapper's own name and version, then appends the library's version string.
        Dim sTmp As String

        ' GetApiVersion writes into the string passed by reference, so a 100-space buffer is
        ' prepared first; RTrim then removes the unused padding.
        sTmp = Space(100)
        GetApiVersion(sTmp)
        sTmp = RTrim(sTmp)

        ' With the constants shown, the text starts "VMAXCOM.DLL v1.15.058 " and is followed by
        ' whatever the library wrote. If the library wrote nothing, the result ends with that
        ' space.
        sVersion = CLASS_NAME + " v" + CLASS_VERSION_H + "." + CLASS_VERSION_L + "." + CLASS_COUNTRY_CODE + " " + sTmp
    End Sub


    ' Comprueba la version de DotNetFramework instalada
    Public Function VersionNetFrameWork(ByRef sVersion As String) As Boolean

        ' Returns True exactly when the library's check does. sVersion is passed to it by
        ' reference, so the library may change the caller's string.
        If CheckRegistryKeyExistance(sVersion) = True Then
            VersionNetFrameWork = True
        Else
            VersionNetFrameWork = False
        End If

    End Function

    ' Abre el puerto serial configurado con los argumentos suministrados por el usuario
    Public Function AbrirPuerto(sPort As String) As UInt32
        Dim wPort As UInt16
        Dim result As UInt32

        ' In VB, comparing with "" also matches Nothing, so a null port string gets INVALID_PARAM
        ' instead of an exception.
        If sPort = "" Then
            AbrirPuerto = INVALID_PARAM
            Exit Function
        End If

        Try
            ' Accepts "COMn" in any letter case or a bare number. "com3" loses its first three
            ' characters and becomes 3, and "7" becomes 7. "COMX", "-1" or a number above 65535
            ' makes Convert throw, which the Catch turns into UNKNOWN_ERROR. "LPT1" fails both
            ' tests and gets INVALID_PARAM.
            If Left(sPort, 3).ToUpper = "COM" Then
                wPort = Convert.ToUInt16(sPort.Remove(0, 3))
            ElseIf IsNumeric(sPort) = True Then
                wPort = Convert.ToUInt16(sPort)
            Else
                AbrirPuerto = INVALID_PARAM
                Exit Function
            End If

            ' The baud rate is fixed at 9600, and the library's return code is passed back
            ' unchanged.
            result = OpenSerialPort(wPort, 9600)
        Catch ex As Exception
            result = UNKNOWN_ERROR
        End Try

        AbrirPuerto = result

    End Function


    ' Cierra el puerto serial
    Public Function CerrarPuerto() As UInt32
        Dim result As UInt32

        Try
            ' Returns the library's code as it is; only an exception becomes UNKNOWN_ERROR.
            result = CloseSerialPort()
        Catch ex As Exception
            result = UNKNOWN_ERROR
        End Try

        CerrarPuerto = result

    End Function

    'Funcion Obtener Estado
    Public Function ObtenerEstado() As UInt32
        Dim result As UInt32
        ' Ten-byte buffer that receives the eight status bytes read below.
        Dim szAnswer(9) As Byte

        Try
            NewMessage()
            ' Command letter "_"; the reply is decoded below into pRetornoStatus.
            AddMessageField("_", 1)

            result = SendSerialMessage()
            ' A send failure returns at once, skips the polling, and leaves pRetornoStatus
            ' untouched.
            If result <> SUCCESS Then
                ObtenerEstado = result
                Exit Function
            End If

            ' Waits while the library reports PORT_IDLE; the call returns only once that state
            ' changes.
            Do
                result = GetCommunicationState()
            Loop While result = PORT_IDLE

            ' The outcome of the exchange comes from GetLastCommError, not from the polled state,
            ' and only SUCCESS lets the reply be parsed.
            result = GetLastCommError()
            If result = SUCCESS Then
                ' Reads eight bytes, starting at reply index 1, into szAnswer(0) through
                ' szAnswer(7).
                GetResponseBytes(szAnswer, 1, 8)

                pRetornoStatus.bCK_STI = szAnswer(0)
                pRetornoStatus.bCK_STV = szAnswer(1)
                pRetornoStatus.bCK_IMP = szAnswer(2)
                pRetornoStatus.bCK_PRT = szAnswer(3)
                pRetornoStatus.bCK_INT = szAnswer(4)
                pRetornoStatus.bCK_SI2 = szAnswer(5)
                ' Byte 6 is an ASCII digit, turned into its number as text by subtracting &H30:
                ' byte &H32 gives "2". The Byte widens to Integer, so a byte below &H30 gives a
                ' negative number instead of overflowing.
                pRetornoStatus.sStatusFiscal = (szAnswer(6) - &H30).ToString
                pRetornoStatus.bCK_VAL = szAnswer(7)

                ' The status string is seven bytes as two-digit uppercase hex, 14 characters in
                ' all. It leaves out byte 6, which is reported separately as sStatusFiscal. Bytes
                ' &H40 and &H0A at the start give "400A".
                pRetornoStatus.sStatus = szAnswer(0).ToString("X2") + szAnswer(1).ToString("X2") + _
                                szAnswer(2).ToString("X2") + szAnswer(3).ToString("X2") + _
                                szAnswer(4).ToString("X2") + szAnswer(5).ToString("X2") + _
                                szAnswer(7).ToString("X2")

            End If

        Catch ex As Exception
            ' Any exception, including one thrown by a library call, ends as UNKNOWN_ERROR.
            result = UNKNOWN_ERROR
        End Try

        ObtenerEstado = result

    End Function

    'Obtener ultimo codigo de respuesta
    Public Function ObtenerUltimoCodigoRespuesta() As UInt32
        Dim lAnswerLength, result As UInt32
        ' Nine-byte buffer, freshly zeroed, so any bytes the reply field does not fill stay NUL.
        Dim szAnswer(8) As Byte

        lAnswerLength = 0

        Try
            NewMessage()
            ' "." asks for the last response code, which field 1 of the reply carries as decimal
            ' text.
            AddMessageField(".", 1)

            result = SendSerialMessage()
            If result <> SUCCESS Then
                ObtenerUltimoCodigoRespuesta = result
                Exit Function
            End If

            Do
                result = GetCommunicationState()
            Loop While result = PORT_IDLE

            result = GetLastCommError()
            If result = SUCCESS Then
                GetResponseField(szAnswer, lAnswerLength, 1)

                ' Trim(Chr(0)) strips the NUL padding of the fixed buffer, the outer Trim strips
                ' spaces, and the rest is parsed as a decimal number: "17" followed by NULs gives
                ' 17. Empty or non-digit text throws, so the method returns UNKNOWN_ERROR and
                ' uiCodeResp keeps its old value.
                pRetornoUltimoCodigoRespuesta.uiCodeResp = System.Convert.ToUInt32(Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0))))
            End If

        Catch ex As Exception
            result = UNKNOWN_ERROR
        End Try

        ObtenerUltimoCodigoRespuesta = result

    End Function

    'Obtner el estado de la impresora
    Public Function ObtenerEstadoImpresora() As UInt32
        Dim lAnswerLength, result As UInt32
        Dim szAnswer(8) As Byte

        lAnswerLength = 0

        Try
            NewMessage()
            ' "e" requests the printer status, which is kept as text rather than parsed.
            AddMessageField("e", 1)

            result = SendSerialMessage()
            If result <> SUCCESS Then
                ObtenerEstadoImpresora = result
                Exit Function
            End If

            Do
                result = GetCommunicationState()
            Loop While result = PORT_IDLE

            result = GetLastCommError()
            If result = SUCCESS Then
                GetResponseField(szAnswer, lAnswerLength, 1)

                ' Only NULs and the spaces around the text are removed; otherwise the text is
                ' stored as received.
                pRetornoStatusImpresora.sStatus = Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0)))

            End If

        Catch ex As Exception
            result = UNKNOWN_ERROR
        End Try

        ObtenerEstadoImpresora = result

    End Function

    'Obtener version del firmware. Los valores de retorno deben validarse con el documento CONTROL DE VERSIONES VAR2, en el programa que ejecuta la impresora
    Public Function ObtenerVersionFirmware() As UInt32
        Dim lAnswerLength As Integer, result As UInt32
        ' Eleven-byte buffer for the version text in reply field 1.
        Dim szAnswer(10) As Byte

        lAnswerLength = 0

        Try
            NewMessage()
            AddMessageField("c", 1)

            result = SendSerialMessage()
            If result <> SUCCESS Then
                ObtenerVersionFirmware = result
                Exit Function
            End If

            Do
                result = GetCommunicationState()
            Loop While result = PORT_IDLE

            result = GetLastCommError()
            If result = SUCCESS Then
                GetResponseField(szAnswer, lAnswerLength, 1)
                ' The version is stored as trimmed text; this method does no comparison on it.
                pRetornoObtenerVersionFirmware.sVersionFw = Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0)))
            End If

        Catch ex As Exception
            result = UNKNOWN_ERROR
        End Try

        ObtenerVersionFirmware = result

    End Function
    'Obtener las caracteristicas del Firmware
    Public Function ObtenerCaracteristicasFirmware() As UInt32
        Dim lAnswerLength As Integer, result As UInt32
        ' One 257-byte buffer is reused for all ten reply fields and cleared before each read
        ' after the first.
        Dim szAnswer(256) As Byte

        lAnswerLength = 0

        Try
            NewMessage()
            AddMessageField("!", 1)

            result = SendSerialMessage()
            If result <> SUCCESS Then
                ObtenerCaracteristicasFirmware = result
                Exit Function
            End If

            Do
                result = GetCommunicationState()
            Loop While result = PORT_IDLE

            result = GetLastCommError()
            If result = SUCCESS Then
                GetResponseField(szAnswer, lAnswerLength, 1)
                ' Each field is copied only if the library reported a non-zero length, so an empty
                ' field leaves that member with its earlier value.
                If lAnswerLength > 0 Then
                    pRetornoObtenerCaracteristicasFirmware.sIdPais = Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0)))
                End If
                ' Zeroing the buffer before each read makes any bytes the next field does not
                ' overwrite decode as NULs that get trimmed, rather than leftovers from a longer
                ' previous field.
                Array.Clear(szAnswer, 0, 256)
                'usVersionFW Hexa 2 bytes
                GetResponseField(szAnswer, lAnswerLength, 2)
                If lAnswerLength > 0 Then
                    Try
                        ' Numeric fields are parsed as decimal text, so "15" gives 15. If parsing
                        ' fails, the inner Catch sets the member to Nothing, which is 0 for
                        ' UInt16. The remaining fields are still read, and the method's result
                        ' does not change.
                        pRetornoObtenerCaracteristicasFirmware.usVersionFwH = System.Convert.ToUInt16(Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0))))
                    Catch ex As Exception
                        pRetornoObtenerCaracteristicasFirmware.usVersionFwH = Nothing
                    End Try

                End If
                Array.Clear(szAnswer, 0, 256)
                'usVersionFW Hexa 2 bytes
                GetResponseField(szAnswer, lAnswerLength, 3)
                If lAnswerLength > 0 Then
                    Try
                        pRetornoObtenerCaracteristicasFirmware.usVersionFwL = System.Convert.ToUInt16(Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0))))
                    Catch ex As Exception
                        pRetornoObtenerCaracteristicasFirmware.usVersionFwL = Nothing
                    End Try
                End If
                Array.Clear(szAnswer, 0, 256)
                GetResponseField(szAnswer, lAnswerLength, 4)
                If lAnswerLength > 0 Then
                    pRetornoObtenerCaracteristicasFirmware.sMarca = Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0)))
                End If
                Array.Clear(szAnswer, 0, 256)
                GetResponseField(szAnswer, lAnswerLength, 5)
                If lAnswerLength > 0 Then
                    pRetornoObtenerCaracteristicasFirmware.sModelo = Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0)))
                End If
                Array.Clear(szAnswer, 0, 256)
                'usIdMecanismoSeg Hexa 2 bytes
                GetResponseField(szAnswer, lAnswerLength, 6)
                If lAnswerLength > 0 Then
                    Try
                        pRetornoObtenerCaracteristicasFirmware.usIdMecanismo = System.Convert.ToUInt16(Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0))))
                    Catch ex As Exception
                        pRetornoObtenerCaracteristicasFirmware.usIdMecanismo = Nothing
                    End Try
                End If
                Array.Clear(szAnswer, 0, 256)
                'uiCapacidadMFfiscal Hexa 4 Bytes
                GetResponseField(szAnswer, lAnswerLength, 7)
                If lAnswerLength > 0 Then
                    Try
                        ' UInt32 fields follow the same rule; a value above 4294967295 also lands
                        ' in the Catch and becomes 0.
                        pRetornoObtenerCaracteristicasFirmware.uiCapacidadMf = System.Convert.ToUInt32(Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0))))
                    Catch ex As Exception
                        pRetornoObtenerCaracteristicasFirmware.uiCapacidadMf = Nothing
                    End Try
                End If
                Array.Clear(szAnswer, 0, 256)
                'uiCapacidadMAfiscal Hexa 4 Bytes
                GetResponseField(szAnswer, lAnswerLength, 8)
                If lAnswerLength > 0 Then
                    Try
                        pRetornoObtenerCaracteristicasFirmware.uiCapacidadMa = System.Convert.ToUInt32(Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0))))
                    Catch ex As Exception
                        pRetornoObtenerCaracteristicasFirmware.uiCapacidadMa = Nothing
                    End Try
                End If
                Array.Clear(szAnswer, 0, 256)
                'usCapacidadRestanteMf hex 2 Bytes
                GetResponseField(szAnswer, lAnswerLength, 9)
                If lAnswerLength > 0 Then
                    Try
                        pRetornoObtenerCaracteristicasFirmware.usCapacidadRestanteMf = System.Convert.ToUInt16(Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0))))
                    Catch ex As Exception
                        pRetornoObtenerCaracteristicasFirmware.usCapacidadRestanteMf = Nothing
                    End Try
                End If

                Array.Clear(szAnswer, 0, 256)
                'usCapacidadRestanteMa hex 2 Bytes
                GetResponseField(szAnswer, lAnswerLength, 10)
                If lAnswerLength > 0 Then
                    ' Unlike the other capacity fields, field 10 is kept as text and not parsed.
                    pRetornoObtenerCaracteristicasFirmware.sCapacidadRestanteMa = Trim(System.Text.Encoding.ASCII.GetString(szAnswer).Trim(Chr(0)))
                End If
            End If

        Catch ex As Exception
            ' An exception outside the inner handlers, such as one from a library call, returns
            ' UNKNOWN_ERROR. Members set earlier in the same call keep their new values.
            result = UNKNOWN_ERROR
        End Try

        ' SUCCESS here means the exchange succeeded, not that every field parsed; parse failures
        ' show only as members set to 0.
        ObtenerCaracteristicasFirmware = result

    End Function

End Class
