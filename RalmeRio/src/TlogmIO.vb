' Talks to a TlogM logger or to a GSM modem over one serial port with AT commands, and through the
' modem checks the SIM, dials or hangs up a remote modem and sends and reads text messages.
' Command templates sit in arCommandAt by modem type and CommandType, and the public methods fill
' their @ placeholders and pass them to one of two ResponseAtCommand overloads. The two-argument
' overload serves logger commands: on RS232 and GSM it writes the command up to three times until
' a reply holds OK, on SMS it sends the command as a text message and takes the body of the
' answering message, and CleanResponse then sets ResponseOk and ErrorType. The four-argument
' overload writes a modem command once, reads with ReadBuffer, whose wait InBufferCount takes from
' the connection type, and hands the text to a per-command parser. OpenComm opens the port and
' sets Status to Ready, and for GSM and SMS it reads the modem type and runs RegistraGsm;
' vModemType stays TlogM until then.
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Runtime.CompilerServices
Imports TlogmBizLogic
Imports System.IO

''' <summary>
''' Calls nest inside each other. On an SMS connection the two-argument ResponseAtCommand calls
''' SendTextMessage, which sends several modem commands and then waits in CntMessaggiInArrivo. That
''' wait reads and deletes the answering message through ResponseAtCommand again. Each nested call
''' purges the port buffers and sets vCmdCntList from its own command, so the flag at any moment
''' belongs to the innermost command sent.
''' </summary>
Public Class TlogmIO

    ''' <summary>
    ''' Port number handed to Rs232. It is the configured port name without its COM prefix, so COM3
    ''' gives 3.
    ''' </summary>
    Private miComPort As Integer
    ''' <summary>
    ''' The single serial port that every read, write and purge in this class goes through. OpenComm
    ''' opens it; CloseComm closes it only while Status is Ready.
    ''' </summary>
    Private WithEvents moRS232 As New Rs232
    Private mlTicks As Long
    ''' <summary>
    ''' Ready after a successful OpenComm and NotReady again after CloseComm. ConnettiModemRemoto
    ''' and CheckStatusLine do nothing useful while it is NotReady.
    ''' </summary>
    Private vTlogmStatus As TlogmStatus = TlogmStatus.NotReady
    ''' <summary>
    ''' Row of arCommandAt used for every modem command. It stays TlogM on an RS232 connection, and
    ''' OpenComm replaces it from TlogmParameters for GSM and SMS. While it is TlogM, every modem
    ''' parser answers with its modem-type error.
    ''' </summary>
    Private vModemType As ModemType = ModemType.TlogM
    Private vTimeOut As Integer
    ''' <summary>
    ''' These four fields hold the results of the last RegistraGsm, each written when its step runs.
    ''' A failed step leaves its own field holding the error text, and the later fields keep their
    ''' old values.
    ''' </summary>
    Private vSimStatus As String = ""
    Private vSimRegNetwork As String = ""
    Private vGsmOperatorCode As String = ""
    Private vQualityOfSignal As String = ""
    ''' <summary>
    ''' OpenComm and CloseComm clear it before they start; RegistraGsm writes it only when a step
    ''' fails.
    ''' </summary>
    Private vErrorMessage As String = ""
    ''' <summary>
    ''' The first index is ModemType (0 to 3) and the second is CommandType (0 to 80, SetEscape
    ''' being 79 and DeleteRangeTimeMeter 80). Logger commands are filled only in the TlogM row and
    ''' GSM commands only in the three modem rows; SetEscape is in every row. Any entry not set by
    ''' InizializzaComandiAT stays Nothing.
    ''' </summary>
    Private arCommandAt(3, 80) As String
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Set once by the constructor. It picks the port settings in PortSettings, the default wait in
    ''' InBufferCount, the route in the two-argument ResponseAtCommand and the success word in
    ''' CleanResponse.
    ''' </summary>
    Private vConnectionType As ConnectionType
    Private StoInviandoUnMessaggio As Boolean = False
    Private EseguiCntMsgArrivo As Boolean = True
    ''' <summary>
    ''' Written by CleanResponse for every logger command: True when the reply contains OK on RS232
    ''' and GSM, or ACK on SMS.
    ''' </summary>
    Private vResponseOk As Boolean = False
    ''' <summary>
    ''' Command name from ErrorTypeFunction when the last logger reply failed, and empty when it
    ''' passed.
    ''' </summary>
    Private vErrorType As String = ""
    ''' <summary>
    ''' Destination of the text messages that carry logger commands when the connection is SMS.
    ''' </summary>
    Private vTelephoneNumber As String = ""
    ''' <summary>
    ''' True while the command being handled contains AT+CNTLIST. ReadBuffer then keeps reading for
    ''' as long as bytes arrive, and InBufferCount waits five times longer on GSM.
    ''' </summary>
    Private vCmdCntList As Boolean = False
    Private vOpenConnErrorCode As Integer
    ''' <summary>
    ''' Source of the read waits, of the number of polls for an answering message, and of the
    ''' language used for translated texts.
    ''' </summary>
    Private Param As New Parameters
    ''' <summary>
    ''' Used here only for textTranslate of the Italian texts that the modem parsers return.
    ''' </summary>
    Dim cu As New Utilities

    Private Declare Ansi Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Long)

    ''' <summary>
    ''' The command table is filled here, so arCommandAt is usable right after construction; the
    ''' port stays closed until OpenComm.
    ''' </summary>
    Public Sub New(ByVal ConnectionType As ConnectionType)
        vConnectionType = ConnectionType
        InizializzaComandiAT()
    End Sub

    ''' <summary>
    ''' Read only by the two-argument ResponseAtCommand on an SMS connection, where it is the number
    ''' each logger command is sent to, so set it before such commands.
    ''' </summary>
    Public Property TelephoneNumber() As String
        Get
            Return vTelephoneNumber
        End Get
        Set(ByVal Value As String)
            vTelephoneNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this by hand changes CloseComm as well, because CloseComm calls Close only while the
    ''' value is Ready.
    ''' </summary>
    Public Property Status() As TlogmStatus
        Get
            Return vTlogmStatus
        End Get
        Set(ByVal Value As TlogmStatus)
            vTlogmStatus = Value
        End Set
    End Property

    ReadOnly Property ErrorMessage() As String
        Get
            Return vErrorMessage
        End Get
    End Property

    Public Property ResponseOk() As Boolean
        Get
            Return vResponseOk
        End Get
        Set(ByVal value As Boolean)
            vResponseOk = False
        End Set
    End Property

    ReadOnly Property SimStatus() As String
        Get
            Return vSimStatus
        End Get
    End Property

    ReadOnly Property SimRegNetwork() As String
        Get
            Return vSimRegNetwork
        End Get
    End Property

    ''' <summary>
    ''' After RegistraGsm succeeds, this holds the operator text without the "OK " prefix that the
    ''' parser puts in front.
    ''' </summary>
    ReadOnly Property GsmOperatorCode() As String
        Get
            Return vGsmOperatorCode
        End Get
    End Property

    ''' <summary>
    ''' Holds the translated band word from CheckQualityOfSignal, not the raw number the modem
    ''' reported.
    ''' </summary>
    ReadOnly Property QualityOfSignal() As String
        Get
            Return vQualityOfSignal
        End Get
    End Property

    ReadOnly Property ErrorType() As String
        Get
            Return vErrorType
        End Get
    End Property

    ReadOnly Property OpenConnErrorCode() As Integer
        Get
            Return vOpenConnErrorCode
        End Get
    End Property

    ''' <summary>
    ''' True when the port of this connection type is among the ports of the machine.
    ''' </summary>
    Public Function CntExistPort() As Boolean
        ' GetPortNames returns names such as COM3, so the full name built by PortSettings is
        ' compared exactly and case-sensitively. No port is opened by this check.
        Return Array.IndexOf(SerialPort.GetPortNames(), PortSettings().PortName) > -1
    End Function

    ''' <summary>
    ''' Opens the port of this connection type with its settings from TlogmParameters, and for GSM and
    ''' SMS takes the modem type from there too; then Status is Ready and the SIM is checked. On
    ''' failure Status stays (or, when the SIM check fails, goes back to) NotReady, with ErrorMessage
    ''' and OpenConnErrorCode 1 (the port) or 2 (the SIM).
    ''' </summary>
    Public Sub OpenComm()

        ' Both results are cleared so a caller sees only the outcome of this attempt.
        vErrorMessage = ""
        vOpenConnErrorCode = 0

        Try
            Dim Settings As CntConnectionRs232 = PortSettings()
            ' CInt turns the name into the number Rs232 wants. A name that is not COM followed by
            ' digits throws inside the Try and is reported like a failed Open.
            miComPort = CInt(Settings.PortName.Replace("COM", ""))
            With moRS232
                .Port = miComPort
                .BaudRate = Settings.BaudRate
                .DataBit = Settings.DataBits
                .StopBit = Settings.StopBits
                .Parity = Settings.Parity
                .Timeout = Settings.ReadTimeout
                .Open()
            End With
        Catch oEx As System.Exception
            vErrorMessage = oEx.Message
            vOpenConnErrorCode = 1
            Return
        End Try

        ' The modem type is read only after the port opened, and an RS232 connection keeps the
        ' TlogM row. CType maps the stored value onto ModemType: 0 TlogM, 1 DigicomPocketMicro, 2
        ' Wavecom, 3 DigicomUsbWaveGprsM.
        If vConnectionType <> ConnectionType.RS232 Then vModemType = CType(New TlogmParameters().ModemType, ModemType)
        ' Ready must be set before CheckSim runs, because CloseComm closes the port only when
        ' Status is Ready.
        vTlogmStatus = TlogmStatus.Ready
        CheckSim(vConnectionType)
        If vTlogmStatus = TlogmStatus.NotReady Then vOpenConnErrorCode = 2

    End Sub

    ''' <summary>
    ''' Runs RegistraGsm for GSM and SMS connections only. When a step fails it closes the port,
    ''' which also returns Status to NotReady.
    ''' </summary>
    Private Sub CheckSim(ByVal Connection As ConnectionType)

        If Connection = RalmeRio.TlogmIO.ConnectionType.GSM Or Connection = RalmeRio.TlogmIO.ConnectionType.SMS Then
            If Not RegistraGsm() Then
                ' CloseComm clears ErrorMessage; the failed check's text is kept.
                Dim RegistraGsmError As String = vErrorMessage
                CloseComm()
                vErrorMessage = RegistraGsmError
            End If
        End If

    End Sub

    ''' <summary>
    ''' Close is called only while Status is Ready, so a second call, or a call before OpenComm,
    ''' does nothing but clear ErrorMessage. An exception from Close leaves Status at Ready and puts
    ''' its text in ErrorMessage.
    ''' </summary>
    Public Sub CloseComm()

        vErrorMessage = ""

        Try
            If vTlogmStatus = TlogmStatus.Ready Then
                moRS232.Close()
                vTlogmStatus = TlogmStatus.NotReady
            End If

        Catch oEx As System.Exception
            vErrorMessage = oEx.Message
        End Try

    End Sub

    ''' <summary>
    ''' Runs four queries in a fixed order (SIM status, network registration, operator, signal
    ''' quality) and stops at the first that fails, copying its text to ErrorMessage. Each query
    ''' goes through the four-argument ResponseAtCommand, whose parser returns exactly OK, or "OK "
    ''' followed by a value, on success.
    ''' </summary>
    Public Function RegistraGsm() As Boolean

        ' Refills the table with the same strings the constructor wrote.
        InizializzaComandiAT()

        vSimStatus = ResponseAtCommand(vModemType, CommandType.SimStatus, arCommandAt(vModemType, CommandType.SimStatus), ControlChars.Cr)
        ' The SIM parser returns exactly OK only for +CPIN: READY. A PIN, PUK or PIN2 request ends
        ' the check with its translated text.
        If vSimStatus <> "OK" Then
            vErrorMessage = vSimStatus
            Return False
        End If

        vSimRegNetwork = ResponseAtCommand(vModemType, CommandType.SimRegistrataAllaRete, arCommandAt(vModemType, CommandType.SimRegistrataAllaRete), ControlChars.Cr)
        If vSimRegNetwork <> "OK" Then
            vErrorMessage = vSimRegNetwork
            Return False
        End If

        vGsmOperatorCode = ResponseAtCommand(vModemType, CommandType.IdGsmOperator, arCommandAt(vModemType, CommandType.IdGsmOperator), ControlChars.Cr)
        ' The operator parser returns "OK " followed by the value, so success is found with
        ' IndexOf and the three-character prefix is then removed: "OK X" keeps X.
        If vGsmOperatorCode.IndexOf("OK") = -1 Then
            vErrorMessage = vGsmOperatorCode
            Return False
        Else
            vGsmOperatorCode = vGsmOperatorCode.Remove(0, 3)
        End If

        vQualityOfSignal = ResponseAtCommand(vModemType, CommandType.SignalQuality, arCommandAt(vModemType, CommandType.SignalQuality), ControlChars.Cr)
        ' Same prefix rule as the operator step. The number left after it is turned into a band
        ' word, for example "OK 14" becomes 14 and then Buono.
        If vQualityOfSignal.IndexOf("OK") = -1 Then
            vErrorMessage = vQualityOfSignal
            Return False
        Else
            vQualityOfSignal = vQualityOfSignal.Remove(0, 3)
            vQualityOfSignal = CheckQualityOfSignal(vModemType, vQualityOfSignal)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Connette il Modem 1 al Modem 2 - Modem 2 risponde arrivato l'SMS di allarme (nB. Il comando deve essere inviato su Rs232)
    ''' </summary>
    ''' <returns>Messaggio di errore</returns>
    ''' <remarks></remarks>
    Public Function ConnettiModemRemoto(ByVal TelephoneNumber As String) As String
        Dim Result As String
        Dim StrDialing As String
        Dim CntTentativi As Integer

        ' With Status NotReady a fixed message is returned and nothing is written to the port.
        If vTlogmStatus = TlogmStatus.NotReady Then Return "Modem chiamante non connesso o non presente"

        ' AT+CBST=0,0,1 sets the data bearer before the dial. A reply without "OK" is returned as
        ' it is, and no call is made.
        Result = ResponseAtCommand(vModemType, CommandType.ConnectionTypeModemMultistandardV32,
                arCommandAt(vModemType, CommandType.ConnectionTypeModemMultistandardV32), ControlChars.Cr)
        If Not Result.Contains("OK") Then Return Result

        ' A dial reply containing "ERROR", or already holding the final dial result, stops here.
        ' Anything else, including an empty read, goes on to wait for the connect result.
        Result = ResponseAtCommand(vModemType, CommandType.ModemDialing, arCommandAt(vModemType, CommandType.ModemDialing).Replace("@TelephoneNumber", TelephoneNumber), ControlChars.Cr)
        If Result.Contains("CONNECT") Or Result.Contains("BUSY") Or Result.Contains("NO ANSWER") Or Result.Contains("NO CARRIER") Then Return Result

        If Not Result.Contains("ERROR") Then
            StrDialing = ""
            CntTentativi = 0

            ' Up to 21 reads, CntTentativi 0 to 20, each waiting one second, look for one of the
            ' four final dial results. If none comes, the text of the last read is returned, and
            ' it may be empty.
            Do

                StrDialing = ReadBuffer(1000)

                If StrDialing.Contains("CONNECT") Or StrDialing.Contains("BUSY") Or StrDialing.Contains("NO ANSWER") Or StrDialing.Contains("NO CARRIER") Then
                    Return StrDialing
                End If

                CntTentativi += 1
            Loop Until CntTentativi > 20

            Return StrDialing

        Else
            Return Result
        End If

    End Function


    ''' <summary>
    ''' Sconnette il Modem 1 dal Modem2 (Nota: si usa Rs232 Class attraverso i metodi ReadRs232 e WriteRs232
    ''' </summary>
    ''' <returns>Messaggio di errore</returns>
    ''' <remarks></remarks>
    Public Function SconnettiModemRemoto() As String
        ' Pending bytes are dropped first, so the drain read after the escape holds only what the
        ' modem sends in answer to it.
        ClearTxRxBuffers()

        If TestConnRs232() Then
            Try
                ' +++ is the Hayes escape sequence that takes a modem from data mode back to
                ' command mode. It is written without a terminator, and the read that follows
                ' waits about two seconds and discards the answer.
                moRS232.Write("+++")
                ReadBuffer(2000)
            Catch ex As Exception
                ' An exception while writing the escape or draining the answer gives the generic
                ' error, and ATH is never sent.
                Return "Error on Disconnect Modem"
            End Try

            Thread.Sleep(500)
            ' ATH goes through the four-argument ResponseAtCommand, which purges the buffers again
            ' and returns the raw reply unless the reply begins with OK.
            Return ResponseAtCommand(vModemType, CommandType.DisconnectModem, arCommandAt(vModemType, CommandType.DisconnectModem), ControlChars.Cr)
        End If

        ' Reached only when the port test fails; nothing is written.
        Return "Error on Disconnect Modem"

    End Function

    ''' <summary>
    ''' Legge lo status di una porta COM
    ''' </summary>
    ''' <param name="StatusLine">Status</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function CheckStatusLine(ByVal StatusLine As StatusLine) As Boolean

        ' Lines are read only while Status is Ready; otherwise every line reports False. A
        ' StatusLine value outside the four members falls back to clear-to-send.
        If vTlogmStatus = TlogmStatus.Ready Then
            Select Case StatusLine
                Case StatusLine.ClearToSendOn
                    Return moRS232.CheckLineStatus(Rs232.ModemStatusBits.ClearToSendOn)
                Case StatusLine.DataSetReadyOn
                    Return moRS232.CheckLineStatus(Rs232.ModemStatusBits.DataSetReadyOn)
                Case StatusLine.RingIndicatorOn
                    Return moRS232.CheckLineStatus(Rs232.ModemStatusBits.RingIndicatorOn)
                Case StatusLine.CarrierDetect
                    Return moRS232.CheckLineStatus(Rs232.ModemStatusBits.CarrierDetect)
                Case Else
                    Return moRS232.CheckLineStatus(Rs232.ModemStatusBits.ClearToSendOn)
            End Select
        End If

        Return False

    End Function

    ''' <summary>
    ''' Invia un messaggio GSM SMS a un modem remoto
    ''' </summary>
    ''' <param name="Destinazione">Numero telefonico del modem remoto</param>
    ''' <param name="Testo">Messaggio da inviare es. Hello word!</param>
    ''' <remarks>Messaggio di errore</remarks>
    Public Function SendTextMessage(Destinazione As String, Testo As String, ReportRequest As Boolean) As String
        Dim Result As String
        Dim ResultSend As String
        Dim ResultListMessages As String
        Dim Result1CurrentMessageFormat As String
        Dim Result2SetCurrentMessageFormat As String
        Dim Result3SaveConfiguration As String

        Try
            ' The flag stays False for the whole send, and the Finally sets it back on each early
            ' return and on an exception as well.
            EseguiCntMsgArrivo = False

            ' The format parser answers "PDU", "Text" or a text starting with ERROR. Only PDU
            ' triggers the switch to text mode and the AT&W that saves it.
            Result1CurrentMessageFormat = ResponseAtCommand(vModemType, CommandType.GetCurrentMessageFormat, arCommandAt(vModemType, CommandType.GetCurrentMessageFormat), ControlChars.Cr)
            If Result1CurrentMessageFormat.Contains("ERROR") Then Return Result1CurrentMessageFormat

            ' Imposto il Formato del Messaggio su Text se PDU
            If Result1CurrentMessageFormat = "PDU" Then

                Result2SetCurrentMessageFormat = ResponseAtCommand(vModemType, CommandType.SetCurrentMessageFormat, arCommandAt(vModemType, CommandType.SetCurrentMessageFormat), ControlChars.Cr)
                If Result2SetCurrentMessageFormat.Contains("ERROR") Then Return Result2SetCurrentMessageFormat

                ' AT&W is sent right after the switch to text mode and, like the switch, stops the
                ' send when its reply contains ERROR.
                Result3SaveConfiguration = ResponseAtCommand(vModemType, CommandType.SaveConfiguration, arCommandAt(vModemType, CommandType.SaveConfiguration), ControlChars.Cr)
                If Result3SaveConfiguration.Contains("ERROR") Then Return Result3SaveConfiguration

            End If

            ' AT+CNMI=1,1 is sent before every message and asks the modem to report each stored
            ' incoming message with a +CMTI notice, which CntMessaggiInArrivo waits for after the
            ' send. Its parser returns the raw reply unless it begins with OK, so only an ERROR
            ' inside that reply stops here.
            ResultListMessages = ResponseAtCommand(vModemType, CommandType.ReceiptMessageEnabled,
                arCommandAt(vModemType, CommandType.ReceiptMessageEnabled), ControlChars.Cr)
            If ResultListMessages.Contains("ERROR") Then Return ResultListMessages

            ' Setto il messaggio da inviare
            Result = ResponseAtCommand(vModemType, CommandType.DestinationMessage,
                arCommandAt(vModemType, CommandType.DestinationMessage) & Chr(34) & Destinazione & Chr(34), ControlChars.Cr)
            ' The text may follow only after AT+CMGS="number" has been answered with the ">"
            ' prompt. The text is then written with Ctrl-Z (Chr 26) as terminator instead of CR,
            ' which ends the body in text mode. The SendMessage entry is empty for the GSM modems,
            ' so only Testo is sent.
            If Result.Contains("ERROR") Then Return Result

            ' Invio il messaggio
            ResultSend = ResponseAtCommand(vModemType, CommandType.SendMessage,
                arCommandAt(vModemType, CommandType.SendMessage) & Testo, Chr(26))
            If ResultSend.IndexOf("ERROR") > -1 Or ResultSend.IndexOf("NAK") > -1 Then

            End If

            ' On success this is the body of the answering message found by CntMessaggiInArrivo,
            ' not a delivery status. Otherwise it is a parser's error text or the ERROR text of
            ' the wait.
            Return ResultSend

        Catch ex As System.Exception
            ' An exception anywhere in the sequence is returned as its message text, so callers
            ' always get a string.
            Return ex.Message
        Finally
            EseguiCntMsgArrivo = True
        End Try

    End Function


    ''' <summary>
    ''' IndMessage is appended as it is to AT+CMGR=, and the reply comes back raw unless it begins
    ''' with OK.
    ''' </summary>
    Public Function ReadMessage(ByVal IndMessage As String) As String

        Return ResponseAtCommand(vModemType, CommandType.ReadMessage,
            arCommandAt(vModemType, CommandType.ReadMessage) & IndMessage, ControlChars.Cr)

    End Function

    ''' <summary>
    ''' AT+CMGL="ALL" lists every stored message. For this command the four-argument overload waits
    ''' 10000 ms before reading, instead of the configured wait.
    ''' </summary>
    Public Function ReadAllMessage() As String

        Return ResponseAtCommand(vModemType, CommandType.ReadAllMessages,
            arCommandAt(vModemType, CommandType.ReadAllMessages), ControlChars.Cr)

    End Function

    ''' <summary>
    ''' Drops bytes still waiting in both directions, so a reply cannot mix with leftovers of an
    ''' earlier command. Nothing is purged when the port test fails.
    ''' </summary>
    Private Sub ClearTxRxBuffers()
        If TestConnRs232() Then
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.RXClear Or Rs232.PurgeBuffers.TxClear)
        End If
    End Sub

    ''' <summary>
    ''' Each pass sleeps inside InBufferCount, then reads what is waiting and appends it. Outside
    ''' list mode there is exactly one pass, so the result is whatever arrived within one wait. In
    ''' list mode the passes go on until a wait with a passing port test finds no bytes, up to 501
    ''' passes. A read exception replaces the text collected so far with an error text.
    ''' </summary>
    Public Function ReadBuffer(ByVal timeout As Integer) As String

        Dim CntByteInBuffer As Integer
        Dim Result As String = ""
        Dim CntHelper As Integer
        Dim CntContinua As Boolean = True

        Do While CntContinua
            CntByteInBuffer = InBufferCount(timeout)

            If TestConnRs232() Then
                Try
                    If CntByteInBuffer > 0 Then
                        moRS232.Read(CntByteInBuffer)
                        ' InputStreamString holds what the last Read fetched, and appending it
                        ' joins the passes of list mode into one reply.
                        Result &= moRS232.InputStreamString
                    Else
                        CntContinua = False
                    End If

                Catch ex As System.Exception
                    Result = "Error on readPort: " & ex.Message
                End Try
            End If

            CntHelper += 1

            ' CntHelper caps list mode at 501 passes; with a 1000 ms wait that is about 501
            ' seconds, a little over eight minutes.
            If CntHelper > 500 Or Not vCmdCntList Then CntContinua = False

        Loop

        Return Result

    End Function

    ' -----------------------------------------------------------------------------------------
    '  Funzione vecchia impostata con un ciclo di 2 minuti ripetuto o fino a que non riceve una 
    '  risposta "OK" od "ERROR" da parte del modem. Questo implica, che ad ogni comando del menu 
    '  che produce ERROR, con un messaggio a video, dopo 2 minuti l'Utente venga nuovamente 
    '  informato dell'ERRORE. Ho quindi impostato InBufferCount in 10 secondi senza ciclo passando 
    '  come parametro il Timeout.
    ' -----------------------------------------------------------------------------------------
    Private Function ReadBufferTest() As String

        ' Reads in a loop until one read holds OK or ERROR, or until two minutes have passed.
        Dim ts As TimeSpan
        Dim CntMinPassati As Integer
        Dim CntByteInBuffer As Integer
        Dim Result As String
        Dim startTime As Object
        Dim elapsedTime As Object

        ' --------------------------------------------------
        '  Inizializzo CntMin e startTime
        ' --------------------------------------------------
        CntMinPassati = 0
        startTime = Now()

        ' Only the latest chunk is tested and returned, so a reply split across two reads is never
        ' joined.
        Do

            CntByteInBuffer = InBufferCount(-1)

            If TestConnRs232() Then
                Try
                    If CntByteInBuffer > 0 Then
                        moRS232.Read(CntByteInBuffer)
                        Result = moRS232.InputStreamString

                        If Result.Contains("OK") Or Result.Contains("ERROR") Then
                            Return Result
                        End If

                    End If

                Catch ex As Exception
                    Return "Error on readPort: " & ex.Message
                End Try
            End If

            elapsedTime = Now()
            ' startTime and elapsedTime are Object, so Subtract is resolved at run time on the
            ' DateTime they hold. ts.Minutes is the minutes part of the span, which equals the
            ' whole minutes elapsed while less than an hour has passed.
            ts = elapsedTime.Subtract(startTime)
            CntMinPassati = ts.Minutes

        Loop Until CntMinPassati >= 2

        ' Two minutes without OK or ERROR in any single chunk end the loop here.
        Return "Error on readPort"

    End Function

    ''' <summary>
    ''' A timeout of -1 selects the configured wait for the current connection type; any other value
    ''' is used as milliseconds. For GSM the meter-list wait is five times the normal one, e.g. a
    ''' TimeoutGSM of 2000 gives 10000 ms. The sleep is the only wait: the byte count is taken once,
    ''' after it. A failed port test or byte count gives 0, as when nothing arrived.
    ''' </summary>
    Private Function InBufferCount(ByVal timeout As Integer) As Integer

        If timeout = -1 Then
            Select Case vConnectionType
                Case ConnectionType.RS232
                    timeout = Param.TimeoutRS232
                Case ConnectionType.SMS
                    timeout = Param.TimeoutSMS
                Case ConnectionType.GSM
                    If vCmdCntList Then
                        timeout = Param.TimeoutGSM * 5
                    Else
                        timeout = Param.TimeoutGSM
                    End If
            End Select
        End If

        If TestConnRs232() Then
            Try
                Thread.Sleep(timeout)
                Return moRS232.InBufferCount
            Catch ex As System.Exception
                ' A failing byte count reads as zero bytes, which ends ReadBuffer's loop the same
                ' way silence does.
                Return 0
            End Try
        End If

        Return 0

    End Function

    ' --------------------------------------------------------------------------------------------------------------
    '  Quetso lo uso per la gestione:
    '  + SetNumberTelph, SetNumberSMS, AddMail, SetMail, AddMeterTouch  
    '  + QuerySms, QueryGsm
    '  + SMSTouch, SMSList, 
    ' --------------------------------------------------------------------------------------------------------------
    Private Function ResponseAtCommand(ByVal FullCommandAt As String, ByVal CntChars As String) As String

        ' Routes a ready-made logger command by connection type. vConnectionType is put back
        ' before the send itself, so the waits and CleanResponse see the caller's type.
        Dim Contatore As Integer
        Dim CallerConnectionType = vConnectionType

        ' Any command holding AT+CMGD is forced onto the serial path. The temporary GSM value
        ' steers only the Select below, so on an SMS connection a message delete still goes
        ' straight to the modem instead of inside another text message.
        If FullCommandAt.Contains("AT+CMGD") Then vConnectionType = ConnectionType.GSM

        ' Set here because WriteCommandToRs232 calls ReadBuffer, and ReadBuffer reads this flag.
        If FullCommandAt.Contains("AT+CNTLIST") Then
            vCmdCntList = True
        Else
            vCmdCntList = False
        End If

        ' Starting at 1 gives AttemptResponseFromRs232 three tries: 1, 2 and 3.
        Contatore = 1

        Select Case vConnectionType
            Case ConnectionType.RS232, ConnectionType.GSM
                vConnectionType = CallerConnectionType
                Return AttemptResponseFromRs232(FullCommandAt, CntChars, Contatore)

            Case ConnectionType.SMS
                vConnectionType = CallerConnectionType
                ' The command and its CR become the text of a message to TelephoneNumber. The
                ' answering message's body returned by SendTextMessage is what CleanResponse then
                ' checks for ACK.
                Return SendTextMessage(vTelephoneNumber, FullCommandAt & CntChars, True)

            Case Else
                vResponseOk = False
                ' Only a value outside the three ConnectionType members reaches here.
                vConnectionType = CallerConnectionType
                Return "ERROR: Invalid ConnectionType"
        End Select

    End Function

    ''' <summary>
    ''' Repeats write-and-read until a reply contains OK. A reply with ERROR is retried too, and
    ''' after the third try the last reply is returned as it is. Each try sends the command again,
    ''' so a command with side effects can reach the device up to three times.
    ''' </summary>
    Private Function AttemptResponseFromRs232(ByVal FullCommandAt As String, ByVal CntChars As String, ByVal Contatore As Integer) As String

        Dim Result As String = ""

        Do
            Result = WriteCommandToRs232(FullCommandAt, CntChars)
            If Result.Contains("OK") Then
                Return Result
            End If

            Contatore = Contatore + 1
        Loop Until Contatore > 3

        Return Result

    End Function

    ' --------------------------------------------------------------------------------------------------------------
    '  Quetso lo uso per la gestione:
    '  + Tutto quello che non e SetNumberTelph, SetNumberSMS, AddMail, SetMail, AddMeterTouch, Query GSM, SMS
    ' --------------------------------------------------------------------------------------------------------------
    Private Function ResponseAtCommand(ByVal ModemType As ModemType, ByVal CommandType As CommandType, ByVal FullCommandAt As String,
                                    ByVal CntChars As String) As String

        ' Writes the command and its terminator once, waits, reads once (or several times in list
        ' mode), and passes the text to the parser chosen by CommandType. ModemType picks both the
        ' table entry and the parser branch, and every parser returns its modem-type error for
        ' TlogM. A command type with no case below returns "Comand Error: " followed by its table
        ' entry.
        Dim Response As String
        Dim BufferString As String

        ' Leftover bytes are purged so the read below holds only this command's reply. A write
        ' failure returns before any read.
        ClearTxRxBuffers()

        If TestConnRs232() Then
            Try
                moRS232.Write(FullCommandAt & CntChars)
            Catch ex As System.Exception
                Return "Error on Write Rs232"
            End Try
        Else
            Return "Error on Write Rs232"
        End If

        ' The flag must be set before ReadBuffer, which it steers. When the text of an SMS carries
        ' AT+CNTLIST, as GetMetersList does on an SMS connection, the read after the send also
        ' runs in list mode.
        If FullCommandAt.Contains("AT+CNTLIST") Then
            vCmdCntList = True
        Else
            vCmdCntList = False
        End If

        If CommandType = RalmeRio.TlogmIO.CommandType.ReadAllMessages Then
            ' La IF é necessaria:  CommandType.ReadAllMessages = 10000 ........
            BufferString = ReadBuffer(10000)
        Else
            BufferString = ReadBuffer(-1)
        End If

        ' Default text, kept only for command types that have no parser case below.
        Response = "Comand Error: " & arCommandAt(ModemType, CommandType)

        Select Case CommandType

            Case RalmeRio.TlogmIO.CommandType.SimStatus
                Response = ResponseSimStatus(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.SimRegistrataAllaRete
                Response = ResponseRegistrataAllaRete(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.IdGsmOperator
                Response = ResponseCodOperatoreGsm(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.SignalQuality
                Response = ResponseQualityOfSignal(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.GetCurrentMessageFormat
                Response = ResponseFormatoMessaggio(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.SetCurrentMessageFormat
                Response = ResponseImpostaFormatoTesto(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.SaveConfiguration
                Response = ResponseSalvaConfigurazione(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.DestinationMessage
                Response = ResponseDestinazioneMessaggio(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.SendMessage
                Response = ResponseInvioMessaggio(ModemType, BufferString)
                ' For a send, a passed prompt check is replaced by the outcome of waiting for the
                ' answering message, so the caller gets that message's body or a not-received
                ' error.
                If Response = "OK" Then
                    Response = CntMessaggiInArrivo()
                End If
            Case RalmeRio.TlogmIO.CommandType.ReadMessage
                Response = ResponseLeggiMessaggio(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.ReadAllMessages
                Response = ResponseLeggiTuttiMessaggi(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.DeleteMessage
                Response = ResponseCancellaMessaggio(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.ReceiptMessageEnabled
                Response = ResponseRicezioneSmsOn(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.ConnectionTypeModemMultistandardV32
                Response = ResponseCollegamentoModemMultistandardV32(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.ConnectionTypeModemV110
                Response = ResponseCollegamentoModemV110(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.ModemDialing
                Response = ResponseChiamataModem(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.DisconnectModem
                Response = ResponseDisconnettiModem(ModemType, BufferString)

            Case RalmeRio.TlogmIO.CommandType.AutomaticConnection
                Response = DisconnessioneAutomatica(ModemType, BufferString)

        End Select

        Return Response

    End Function

    ''' <summary>
    ''' Polls for a +CMTI notice SmsReadingsNumber + 1 times; each poll is one ReadBuffer(-1) wait
    ''' followed by a one-second pause when nothing usable came. With SmsReadingsNumber 5 and a 2000
    ''' ms wait it gives up after six polls, about 18 seconds. The first notice that yields a read
    ''' message returns that message's body.
    ''' </summary>
    Private Function CntMessaggiInArrivo() As String
        Dim CntTentativi As Integer
        Dim SmsReadingsNumber As Integer

        CntTentativi = 0

        Try

            ' Read once, before the loop starts.
            SmsReadingsNumber = Param.SmsReadingsNumber

            Do While CntTentativi <= SmsReadingsNumber

                Dim BufferString As String = ReadBuffer(-1)

                If BufferString <> "" Then

                    ' The notice text is replaced by the raw reply of AT+CMGR for the index it
                    ' names; an empty value means no usable notice came and polling goes on.
                    BufferString = LeggiMessaggioInArrivo(vModemType, BufferString)

                    If BufferString <> "" Then

                        ' Originator and TimeStamp are parsed from the same reply, but only Body
                        ' leaves this method.
                        Dim Sms As New SMSDeliver

                        Sms.Originator = GetOriginator(vModemType, BufferString)
                        Sms.Body = GetBody(vModemType, BufferString)
                        Sms.TimeStamp = GetTimeStamp(vModemType, BufferString)

                        Return Sms.Body

                    End If
                End If

                Thread.Sleep(1000)
                CntTentativi += 1

            Loop

        Catch ex As Exception
            ' A parsing exception, such as a reply too short for GetBody, ends the wait at once
            ' with this text.
            Return "ERROR: feedback sms not received: " & ex.Message
        End Try

        Return "ERROR: feedback sms not received"

    End Function

    ''' <summary>
    ''' Rows 1 to 3 receive identical modem strings, so the three modem types differ here only by
    ''' row. The @ words are placeholders that the public methods replace, while ! and ? are sent as
    ''' written.
    ''' </summary>
    Private Sub InizializzaComandiAT()

        ' -----------------------------------------
        '  Commadi AT standard
        ' -----------------------------------------
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.AddMail) = "AT+MAILLIST=@Index,@Adress"
        ' @IdMeter is filled in by AddMeter and DeleteMeter.
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.AddMeter) = "AT+CNTREG=@IdMeter"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.AddSMSNumber) = "AT+SMSLIST=@Index,@Number"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.AddTelephoneNumber) = "AT+GSMLIST=@Index,@Number"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteGprsConfiguration) = "AT+GPRSCONFIG=!"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteGprsConnectionAuthentication) = "AT+GPRSAUTH=,"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteMail) = "AT+MAILLIST=@Index,!"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteMeter) = "AT+CNTDEREG=@IdMeter"
        ' DeleteRangeTimeMeter and ResetRangeTimeMeter send the same text, and so do
        ' DeleteRangeTimeGSM and ResetRangeTimeGSM.
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteRangeTimeMeter) = "AT+RFWIN=!"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteRangeTimeGSM) = "AT+GSMWIN=!"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteServerMailConfiguration) = "AT+SMTPCONFIG=,"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteServerMailConnectionAuthentication) = "AT+SMTPAUTH=,"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteSMSNumber) = "AT+SMSLIST=@Index,!"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.DeleteTelephoneNumber) = "AT+GSMLIST=@Index,!"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetClock) = "AT+DT"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetFirmwareVersion) = "AT+VER"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetFrequencyGSM) = "AT+GSMMASK=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetFrequencyMeter) = "AT+RFMASK=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetFrequencyReport) = "AT+REPORT=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetGprsConfiguration) = "AT+GPRSCONFIG=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetGprsConnectionAuthentication) = "AT+GPRSAUTH=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetMail) = "AT+MAILLIST=@Index,?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetMailList) = "AT+MAILLIST=?"
        ' This is the text whose presence switches on list mode in both ResponseAtCommand
        ' overloads.
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetMetersList) = "AT+CNTLIST"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetPIN) = "AT+XPIN=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetRangeTimeGSM) = "AT+GSMWIN=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetRangeTimeMeter) = "AT+RFWIN=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetRoamingRegistration) = "AT+RMI=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetServerMailConfiguration) = "AT+SMTPCONFIG=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetServerMailConnectionAuthentication) = "AT+SMTPAUTH=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetSMSList) = "AT+SMSLIST=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetSMSNumber) = "AT+SMSLIST=@Index,?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetTelephoneNumber) = "AT+GSMLIST=@Index,?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetTelephonesList) = "AT+GSMLIST=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetID) = "AT+ID=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.GetSimNumber) = "AT+SIMNUMBER=?"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.ModulePresence) = "AT"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.ResetModule) = "AT+RESET"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.ResetRangeTimeGSM) = "AT+GSMWIN=!"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.ResetRangeTimeMeter) = "AT+RFWIN=!"
        ' SetClock fills this layout, and GetClock reads the reply at the same field offsets.
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetClock) = "AT+DT=@Hour:@Minutes:@Seconds,@Year/@Month/@Day"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetFormFactory) = "AT+FACTORY"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetFrequencyGSM) = "AT+GSMMASK=@HexDays"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetFrequencyMeter) = "AT+RFMASK=@HexDays"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetFrequencyReport) = "AT+REPORT=@Hour:@Minutes,@HexDays"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetGprsConfiguration) = "AT+GPRSCONFIG=@Apn"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetGprsConnectionAuthentication) =
            "AT+GPRSAUTH=@Username,@Password"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetMail) =
           "AT+MAILLIST=@Index,@Mail"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetPIN) = "AT+XPIN=@Pin"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetRangeTimeGSM) =
            "AT+GSMWIN=@HourStart:@MinutesStart,@HourEnd:@MinutesEnd"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetRangeTimeMeter) =
           "AT+RFWIN=@HourStart:@MinutesStart,@HourEnd:@MinutesEnd"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetRoamingRegistration) = "AT+RMI=@Flag,@OperatorName"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetServerMailConfiguration) =
            "AT+SMTPCONFIG=@MailAdress,@ServerSmtp"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetServerMailConnectionAuthentication) =
           "AT+SMTPAUTH=@Username,@Password"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetSMSNumber) =
          "AT+SMSLIST=@Index,@TelephoneNumber"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetGsmNumber) =
           "AT+GSMLIST=@Index,@TelephoneNumber"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetID) = "AT+ID=@ID"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetSimNumber) = "AT+SIMNUMBER=@SimNumber"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetSmsTest) = "AT+SMSTEST"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetMailTest) = "AT+MAILTEST"
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetRFTest) = "AT+RFTEST"
        ' SetEscape sends this single byte with an empty terminator instead of CR.
        arCommandAt(ModemType.TlogM, RalmeRio.TlogmIO.CommandType.SetEscape) = Chr(27)


        ' -----------------------------------------
        '  Commadi AT GSM
        ' -----------------------------------------
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.SimStatus) = "AT+CPIN?"
        ' Row 2 begins here; rows 1 and 3 below repeat the same strings.
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.SimRegistrataAllaRete) = "AT+CREG?"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.IdGsmOperator) = "AT+COPS?"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.SignalQuality) = "AT+CSQ"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.GetCurrentMessageFormat) = "AT+CMGF?"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.SetCurrentMessageFormat) = "AT+CMGF=1"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.SaveConfiguration) = "AT&W"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.DestinationMessage) = "AT+CMGS="
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.SendMessage) = ""
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.ReadMessage) = "AT+CMGR="
        ' The quotes around ALL are Chr(34), giving AT+CMGL="ALL".
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.ReadAllMessages) = "AT+CMGL=" & Chr(34) & "ALL" & Chr(34)
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.DeleteMessage) = "AT+CMGD="
        ' Mode 1 with message indication 1 makes the modem store each incoming message and report
        ' it with +CMTI, which LeggiMessaggioInArrivo parses.
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.ReceiptMessageEnabled) = "AT+CNMI=1,1"
        ' The three bearer settings differ only in their first CBST number, and
        ' ConnettiModemRemoto uses only this one.
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.ConnectionTypeModemMultistandardV32) = "AT+CBST=0,0,1"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.ConnectionTypeModemV110) = "AT+CBST=71,0,1"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.ConnectionTypeModemV32) = "AT+CBST=7,0,1"
        ' ConnettiModemRemoto replaces @TelephoneNumber with no separator, so the number follows
        ' ATD directly.
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.ModemDialing) = "ATD@TelephoneNumber"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.DisconnectModem) = "ATH"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.AutomaticConnection) = "AT&D2"
        arCommandAt(ModemType.Wavecom, RalmeRio.TlogmIO.CommandType.SetEscape) = Chr(27)

        ' Row 1 holds the same strings as row 2; the slightly different order of assignment has no
        ' effect.
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.SimStatus) = "AT+CPIN?"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.SimRegistrataAllaRete) = "AT+CREG?"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.IdGsmOperator) = "AT+COPS?"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.SignalQuality) = "AT+CSQ"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.GetCurrentMessageFormat) = "AT+CMGF?"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.SetCurrentMessageFormat) = "AT+CMGF=1"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.SaveConfiguration) = "AT&W"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.DestinationMessage) = "AT+CMGS="
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.SendMessage) = ""
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.ReadMessage) = "AT+CMGR="
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.DeleteMessage) = "AT+CMGD="
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.ReadAllMessages) = "AT+CMGL=" & Chr(34) & "ALL" & Chr(34)
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.ReceiptMessageEnabled) = "AT+CNMI=1,1"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.ConnectionTypeModemMultistandardV32) = "AT+CBST=0,0,1"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.ConnectionTypeModemV110) = "AT+CBST=71,0,1"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.ConnectionTypeModemV32) = "AT+CBST=7,0,1"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.ModemDialing) = "ATD@TelephoneNumber"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.DisconnectModem) = "ATH"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.AutomaticConnection) = "AT&D2"
        arCommandAt(ModemType.DigicomPocketMicro, RalmeRio.TlogmIO.CommandType.SetEscape) = Chr(27)

        ' Row 3 holds the same strings once more.
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.SimStatus) = "AT+CPIN?"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.SimRegistrataAllaRete) = "AT+CREG?"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.IdGsmOperator) = "AT+COPS?"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.SignalQuality) = "AT+CSQ"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.GetCurrentMessageFormat) = "AT+CMGF?"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.SetCurrentMessageFormat) = "AT+CMGF=1"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.SaveConfiguration) = "AT&W"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.DestinationMessage) = "AT+CMGS="
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.SendMessage) = ""
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.ReadMessage) = "AT+CMGR="
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.DeleteMessage) = "AT+CMGD="
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.ReadAllMessages) = "AT+CMGL=" & Chr(34) & "ALL" & Chr(34)
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.ReceiptMessageEnabled) = "AT+CNMI=1,1"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.ConnectionTypeModemMultistandardV32) = "AT+CBST=0,0,1"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.ConnectionTypeModemV110) = "AT+CBST=71,0,1"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.ConnectionTypeModemV32) = "AT+CBST=7,0,1"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.ModemDialing) = "ATD@TelephoneNumber"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.DisconnectModem) = "ATH"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.AutomaticConnection) = "AT&D2"
        arCommandAt(ModemType.DigicomUsbWaveGprsM, RalmeRio.TlogmIO.CommandType.SetEscape) = Chr(27)

    End Sub

    Private Function ResponseSimStatus(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                ' READY is tested first, so a reply holding it counts as OK whatever else it
                ' contains.
                If BufferString.IndexOf("+CPIN: READY") > -1 Then
                    Return "OK"
                End If

                ' +CPIN: SIM PIN is also the beginning of +CPIN: SIM PIN2, so the PIN case must
                ' exclude PIN2, or a PIN2 request would be reported as a PIN request.
                If BufferString.IndexOf("+CPIN: SIM PIN") > -1 And BufferString.IndexOf("+CPIN: SIM PIN2") = -1 Then
                    Return cu.textTranslate("ERRORE: richiesto codice PIN", Param.LanguageID)
                End If

                If BufferString.IndexOf("+CPIN: SIM PUK") > -1 Then
                    Return cu.textTranslate("ERRORE: richiesto codice PUK", Param.LanguageID)
                End If

                If BufferString.IndexOf("+CPIN: SIM PIN2") > -1 Then
                    Return cu.textTranslate("ERRORE: richiesto codice PIN2", Param.LanguageID)
                End If

                ' Any other reply, an empty read included, ends here.
                Return cu.textTranslate("ERRORE: Risposta non prevista per status SIM", Param.LanguageID)

            Case Else
                ' TlogM, and any value outside the modem rows, reaches this branch, as in every
                ' parser below.
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    Private Function ResponseRegistrataAllaRete(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                ' Only stat 1, registered on the home network, passes. Stats 0 and 2 give the
                ' not-registered text, and any other reply, such as roaming (0,5) or a leading
                ' mode other than 0, gives the unexpected-reply text.
                If BufferString.IndexOf("+CREG: 0,0") > -1 Or BufferString.IndexOf("+CREG: 0,2") > -1 Then
                    Return cu.textTranslate("Modem non registrato alla rete GSM", Param.LanguageID)
                End If

                If BufferString.IndexOf("+CREG: 0,1") > -1 Then
                    Return "OK"
                End If

                Return cu.textTranslate("ERRORE: risposta non prevista su registrazione alla rete", Param.LanguageID)
            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    Private Function ResponseCodOperatoreGsm(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") = -1 Then
                    Return cu.textTranslate("ERRORE: risposta non prevista per codice operatore GSM", Param.LanguageID)
                End If

                ' The first 22 characters of the reply are dropped, and the text up to the next CR
                ' is kept behind "OK ". A reply of 22 characters or fewer, or one with no CR after
                ' that point, gives the error text.
                If BufferString.Length > 22 Then
                    BufferString = BufferString.Remove(0, 22)
                    If BufferString.IndexOf(ControlChars.Cr) > -1 Then
                        Return "OK " & BufferString.Remove(BufferString.IndexOf(ControlChars.Cr))
                    End If
                End If

                Return cu.textTranslate("ERRORE: risposta non prevista per codice operatore GSM", Param.LanguageID)

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    Private Function ResponseQualityOfSignal(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") = -1 Then
                    Return cu.textTranslate("ERRORE: risposta non prevista per qualità del segnale", Param.LanguageID)
                End If

                ' Same scheme with 15 characters: the text between them and the first following
                ' comma is the signal value, returned as "OK " followed by that value.
                If BufferString.Length > 15 Then
                    BufferString = BufferString.Remove(0, 15)
                    If BufferString.IndexOf(",") > -1 Then
                        Return "OK " & BufferString.Remove(BufferString.IndexOf(","))
                    End If
                End If

                Return cu.textTranslate("ERRORE: risposta non prevista per qualità del segnale", Param.LanguageID)

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' Maps the signal number to a band: 0 to 9 Insufficiente, 10 to 15 Buono, 16 to 31 Ottimo, and
    ''' any other value, such as the 99 that +CSQ uses for an unknown level, Non calcolabile. The
    ''' word is then translated. For example, 14 gives Buono.
    ''' </summary>
    Private Function CheckQualityOfSignal(ByVal ModemType As ModemType, ByVal QualityOfSignal As String) As String

        Dim value As Integer

        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                value = CInt(QualityOfSignal)

                If value >= 0 And value < 10 Then
                    Return cu.textTranslate("Insufficiente", Param.LanguageID)
                End If

                If value >= 10 And value < 16 Then
                    Return cu.textTranslate("Buono", Param.LanguageID)
                End If

                If value >= 16 And value < 32 Then
                    Return cu.textTranslate("Ottimo", Param.LanguageID)
                End If

                Return cu.textTranslate("Non calcolabile", Param.LanguageID)

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' +CMGF mode 0 is PDU and mode 1 is text. SendTextMessage switches modes only when it gets
    ''' "PDU".
    ''' </summary>
    Private Function ResponseFormatoMessaggio(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("+CMGF: 0") > -1 Then
                    Return "PDU"
                End If

                If BufferString.IndexOf("+CMGF: 1") > -1 Then
                    Return "Text"
                End If

                Return "ERROR SmsFormat: Unexpected response"

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)

        End Select

    End Function

    Private Function ResponseImpostaFormatoTesto(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                ' Any OK in the reply counts, wherever it stands.
                If BufferString.IndexOf("OK") > -1 Then
                    Return "OK"
                End If

                Return "ERROR Set Text Format: Unexpected response"

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    Private Function ResponseSalvaConfigurazione(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") > -1 Then
                    Return "OK"
                End If

                Return "ERROR Save Configuration: Unexpected response"

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' The &gt; prompt means the modem is waiting for the message text, which the next send writes.
    ''' </summary>
    Private Function ResponseDestinazioneMessaggio(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf(">") > -1 Then
                    Return ">"
                End If

                Return "ERROR Message Destination: Unexpected response"

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' Success is a Ctrl-Z or a &gt; seen in what came back after the text was written, and no
    ''' message reference is checked. OK here makes the four-argument overload go on to wait for the
    ''' answering message.
    ''' </summary>
    Private Function ResponseInvioMessaggio(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf(Chr(26)) > -1 Or BufferString.Contains(">") Then
                    Return "OK"
                End If

                Return "ERROR Message Sending: Unexpected response"

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' The test is IndexOf("OK") &lt;&gt; 0, so the reply is returned unchanged unless it begins
    ''' with OK. An empty read returns an empty string, which LeggiMessaggioInArrivo passes on as no
    ''' message.
    ''' </summary>
    Private Function ResponseLeggiMessaggio(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") <> 0 Then
                    Return BufferString
                End If

                Return "ERROR  Message Reading: Unexpected response"

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' Returns the whole listing as received. The longer wait before the single read is chosen in
    ''' the four-argument ResponseAtCommand.
    ''' </summary>
    Private Function ResponseLeggiTuttiMessaggi(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") <> 0 Then
                    Return BufferString
                End If

                Return "ERROR Read All Message: Unexpected response"

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' Same rule as the read parser, and it reuses that parser's error text.
    ''' </summary>
    Private Function ResponseCancellaMessaggio(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") <> 0 Then
                    Return BufferString
                End If

                Return "ERROR  Message Reading: Unexpected response"
            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' Returns the raw reply unless it begins with OK. SendTextMessage then stops only when that
    ''' text contains ERROR.
    ''' </summary>
    Private Function ResponseRicezioneSmsOn(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") <> 0 Then
                    Return BufferString
                End If

                Return "ERROR : Unexpected response"

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' Returns the raw reply unless it begins with OK; in that case "ERROR: " is put in front of
    ''' it.
    ''' </summary>
    Private Function ResponseCollegamentoModemMultistandardV32(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") <> 0 Then
                    Return BufferString
                End If

                Return "ERROR: " & BufferString

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' Parser for the V.110 bearer command, with the same rule.
    ''' </summary>
    Private Function ResponseCollegamentoModemV110(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") <> 0 Then
                    Return BufferString
                End If

                Return "ERROR: " & BufferString

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' The dial reply comes back raw, so ConnettiModemRemoto can look for CONNECT, BUSY, NO ANSWER
    ''' or NO CARRIER itself.
    ''' </summary>
    Private Function ResponseChiamataModem(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") <> 0 Then
                    Return BufferString
                End If

                Return "ERROR: " & BufferString

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    Private Function ResponseDisconnettiModem(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") <> 0 Then
                    Return BufferString
                End If

                Return "ERROR: " & BufferString

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' Parser for the AT&amp;D2 command, with the same rule as the other bearer and call parsers.
    ''' </summary>
    Private Function DisconnessioneAutomatica(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM

                If BufferString.IndexOf("OK") <> 0 Then
                    Return BufferString
                End If

                Return "ERROR: " & BufferString

            Case Else
                Return cu.textTranslate("ERRORE: Tipo di modem non trovato", Param.LanguageID)
        End Select

    End Function

    ''' <summary>
    ''' Takes a notification of the form +CMTI: "storage",index. It reads that message with
    ''' AT+CMGR=index and then deletes it with AT+CMGD=index. Everything after `",` is used as the
    ''' index as it stands. An empty result tells the caller to keep waiting.
    ''' </summary>
    Private Function LeggiMessaggioInArrivo(ByVal ModemType As ModemType, ByVal BufferString As String) As String
        Dim Result As String = ""

        ' For TlogM nothing is read, and the empty result makes the caller keep polling.
        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM
                ' Example: from +CMTI: "SM",3 followed by CR LF, the text after the quote-comma
                ' pair is 3 with its CR LF, and that is appended to AT+CMGR= and to AT+CMGD=.
                Dim Index As Integer = BufferString.IndexOf(Chr(34) & ",") 'Seq. di chr 34 e 44

                If Index > -1 Then
                    ' Index + 2 skips both the quote and the comma.
                    BufferString = BufferString.Remove(0, Index + 2)

                    If BufferString.Length > 0 Then
                        ' These nested calls go through the four-argument overload, which purges
                        ' the buffers and resets vCmdCntList. The reply to the delete is not
                        ' checked.
                        Result = ResponseAtCommand(vModemType, CommandType.ReadMessage,
                            arCommandAt(vModemType, CommandType.ReadMessage) & BufferString, ControlChars.Cr)
                        ' Cancello il Messaggio per evitare l'overf del buf di lettura del modem
                        ResponseAtCommand(vModemType, CommandType.DeleteMessage, arCommandAt(vModemType, CommandType.DeleteMessage) & BufferString, ControlChars.Cr)
                    End If
                End If
        End Select

        Return Result

    End Function

    Private Function GetOriginator(ByVal ModemType As ModemType, ByVal BufferString As String) As String

        Dim Result As String = ""

        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM


                ' In a text-mode +CMGR reply the fields are status, sender, an empty name field
                ' and the quoted timestamp. Removing everything through the first comma leaves the
                ' quoted sender at the front; cutting at the next comma and dropping the quotes
                ' yields it. A reply with no comma gives an empty result.
                BufferString = TogliVirgola(1, BufferString) ' tolgo la virgola 1 volta

                If BufferString <> "" Then
                    If BufferString.IndexOf(",") <> -1 Then
                        BufferString = BufferString.Remove(BufferString.IndexOf(","))
                    End If

                    Result = BufferString.Replace(Chr(34), "")

                End If

        End Select

        Return Result

    End Function

    Private Function GetTimeStamp(ByVal ModemType As ModemType, ByVal BufferString As String) As DateTime

        Dim Result As DateTime

        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM
                ' Skipping three commas leaves the quoted timestamp, of the form
                ' "yy/MM/dd,hh:mm:ss+zz", at the front. With the quotes removed and the text cut
                ' at the first +, the six two-digit fields sit at offsets 0, 3, 6, 9, 12 and 15,
                ' and the year gets 20 in front. Any failure leaves the default DateTime.
                BufferString = TogliVirgola(3, BufferString) ' tolgo la virgola 3 volte

                If BufferString <> "" Then
                    BufferString = BufferString.Replace(Chr(34), "")

                    If BufferString.IndexOf("+") <> -1 Then
                        BufferString = BufferString.Remove(BufferString.IndexOf("+"))

                        Try
                            Result = New DateTime(CInt("20" & BufferString.Substring(0, 2)),
                                                  CInt(BufferString.Substring(3, 2)), CInt(BufferString.Substring(6, 2)),
                                                  CInt(BufferString.Substring(9, 2)), CInt(BufferString.Substring(12, 2)),
                                                  CInt(BufferString.Substring(15, 2)))

                        Catch ex As Exception
                            Result = Nothing
                        End Try
                    End If
                End If
        End Select

        Return Result

    End Function

    Private Function GetBody(ByVal ModemType As ModemType, ByVal BufferString As String) As String

        Dim Result As String = ""

        Select Case ModemType
            Case ModemType.Wavecom, ModemType.DigicomPocketMicro, ModemType.DigicomUsbWaveGprsM
                ' After three commas the quoted timestamp comes first. Its 22 characters (quote,
                ' yy/MM/dd, comma, hh:mm:ss+zz, quote) plus the CR LF after it make the 24
                ' removed, so the text then starts with the body. The cut four characters before
                ' the first OK drops the CR LF CR LF ahead of the final OK. A text shorter than 24
                ' characters makes Remove throw.
                BufferString = TogliVirgola(3, BufferString) ' tolgo la virgola 3 volte

                If BufferString <> "" Then
                    Result = BufferString.Remove(0, 24)
                    If Result.IndexOf("OK") <> -1 Then
                        Result = Result.Remove(Result.IndexOf("OK") - 4)

                    End If

                End If

        End Select

        Return Result

    End Function

    ''' <summary>
    ''' Removes everything up to and including the NVolte-th comma. With fewer commas it returns the
    ''' text after the last comma found, and with none an empty string. For example, with NVolte 3,
    ''' "a,b,c,d" gives "d" and "a,b" gives "b".
    ''' </summary>
    Private Function TogliVirgola(ByVal NVolte As Short, ByVal BufferString As String) As String
        Dim Result As String = ""
        For I As Short = 1 To NVolte
            Dim Index As Integer = BufferString.IndexOf(",")

            If Index <> -1 Then
                BufferString = BufferString.Remove(0, (Index + 1)) 'tolgo i primi Index caratteri
                Result = BufferString
            Else
                Exit For
            End If

        Next

        Return Result

    End Function


    ''' <summary>
    ''' Invia un comando GSM AT alla porta seriale RS232
    ''' </summary>
    ''' <param name="FullCommandAt">Comando AT da inviare</param>
    ''' <param name="CntChars">Caratteri di conclusione da inviare es.Chr(13)</param>
    ''' <returns></returns>
    ''' <remarks>Risposta e/o messaggio di errore</remarks>
    Private Function WriteCommandToRs232(ByVal FullCommandAt As String, ByVal CntChars As String) As String

        ' Serves the logger path: it sends and reads without parsing, and ReadBuffer(-1) uses the
        ' configured wait, in list mode when the command is AT+CNTLIST.
        If TestConnRs232() Then
            Try
                ' The purge sits inside the Try, so an exception from the purge, the write or the
                ' read gives this same text.
                ClearTxRxBuffers()
                moRS232.Write(FullCommandAt & CntChars)
                Return ReadBuffer(-1)
            Catch ex As System.Exception
                Return "Error on Write to RS232"
            End Try
        Else
            Return "Error on Write to RS232"
        End If

    End Function

    Public Function AddMail(ByVal Index As Integer, ByVal Address As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.AddMail).Replace("@Index", Index.ToString)
        CmdAt = CmdAt.Replace("@Adress", Address)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    ''' <summary>
    ''' The same built command is passed to CleanResponse, so its echo can be removed from the reply
    ''' before the OK test; every logger method below follows this pattern.
    ''' </summary>
    Public Function AddMeter(ByVal IdMeter As String) As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.AddMeter).Replace("@IdMeter", IdMeter), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.AddMeter).Replace("@IdMeter", IdMeter))

    End Function

    Public Function AddSMSNumber(ByVal Index As Integer, ByVal Number As String) As String
        Dim CmdAt As String

        ' Index is written as its decimal text, and Number goes in as given.
        CmdAt = arCommandAt(ModemType.TlogM, CommandType.AddSMSNumber).Replace("@Index", Index.ToString)
        CmdAt = CmdAt.Replace("@Number", Number)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function AddTelephoneNumber(ByVal Index As Integer, ByVal Number As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.AddTelephoneNumber).Replace("@Index", Index.ToString)
        CmdAt = CmdAt.Replace("@Number", Number)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function DeleteGprsConfiguration() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteGprsConfiguration), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteGprsConfiguration))

    End Function

    Public Function DeleteGprsConnectionAuthentication() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteGprsConnectionAuthentication), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteGprsConnectionAuthentication))

    End Function

    ''' <summary>
    ''' Index is a string here and is inserted without any check.
    ''' </summary>
    Public Function DeleteMail(ByVal Index As String) As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteMail).Replace("@Index", Index), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteMail).Replace("@Index", Index))

    End Function

    Public Function DeleteMeter(ByVal IdMeter As String) As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteMeter).Replace("@IdMeter", IdMeter), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteMeter).Replace("@IdMeter", IdMeter))

    End Function

    Public Function DeleteRangeTimeMeter() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteRangeTimeMeter), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteRangeTimeMeter))

    End Function

    Public Function DeleteRangeTimeGSM() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteRangeTimeGSM), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteRangeTimeGSM))

    End Function

    Public Function DeleteServerMailConfiguration() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteServerMailConfiguration), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteServerMailConfiguration))

    End Function

    Public Function DeleteServerMailConnectionAuthentication() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteServerMailConnectionAuthentication), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteServerMailConnectionAuthentication))

    End Function

    Public Function DeleteSMSNumber(ByVal Index As String) As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteSMSNumber).Replace("@Index", Index), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteSMSNumber).Replace("@Index", Index))

    End Function

    ''' <summary>
    ''' Uses the modem row of vModemType, not the TlogM row. The AT+CMGD it contains makes the
    ''' two-argument ResponseAtCommand send it on the port even on an SMS connection.
    ''' </summary>
    Public Function DeleteSMSMessage(ByVal Index As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(vModemType, CommandType.DeleteMessage) & Index,
                                               ControlChars.Cr), arCommandAt(vModemType, CommandType.DeleteMessage) & Index)
    End Function

    Public Function DeleteTelephoneNumber(ByVal Index As String) As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.DeleteTelephoneNumber).Replace("@Index", Index), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.DeleteTelephoneNumber).Replace("@Index", Index))

    End Function

    ''' <summary>
    ''' A passing reply of at least 17 characters is read at fixed offsets as hh:mm:ss,yy/MM/dd, the
    ''' layout SetClock writes, and the year gets 2000 added. The date is returned through
    ''' DateTime.ToString, so its form follows the current culture. A bad number or date gives
    ''' "ERROR: " followed by the exception text.
    ''' </summary>
    Public Function GetClock() As String
        Try
            GetClock = CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetClock), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetClock))
            ' The clock is parsed only when CleanResponse reported OK; otherwise the cleaned reply
            ' is returned unparsed.
            If Me.vResponseOk Then
                If GetClock.Length >= 17 Then

                    Dim Hh As Integer = Convert.ToInt32(GetClock.Substring(0, 2))
                    Dim Mi As Integer = Convert.ToInt32(GetClock.Substring(3, 2))
                    Dim Ss As Integer = Convert.ToInt32(GetClock.Substring(6, 2))
                    Dim Year As Integer = 2000 + Convert.ToInt32(GetClock.Substring(9, 2))
                    Dim Month As Integer = Convert.ToInt32(GetClock.Substring(12, 2))
                    Dim Day As Integer = Convert.ToInt32(GetClock.Substring(15, 2))

                    GetClock = New DateTime(Year, Month, Day, Hh, Mi, Ss).ToString
                End If
            End If

        Catch oEx As System.Exception
            Return "ERROR: " & oEx.Message

        End Try

    End Function

    Public Function GetFirmwareVersion() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetFirmwareVersion), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetFirmwareVersion))

    End Function

    Public Function GetFrequencyGSM() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetFrequencyGSM), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetFrequencyGSM))

    End Function

    Public Function GetFrequencyMeter() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetFrequencyMeter), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetFrequencyMeter))

    End Function

    Public Function GetFrequencyReport() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetFrequencyReport), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetFrequencyReport))

    End Function

    Public Function GetGprsConfiguration() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetGprsConfiguration), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetGprsConfiguration))

    End Function

    Public Function GetGprsConnectionAuthentication() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetGprsConnectionAuthentication), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetGprsConnectionAuthentication))

    End Function

    Public Function GetMail(ByVal Index As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetMail).Replace("@Index", Index), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetMail).Replace("@Index", Index))

    End Function

    Public Function GetMailList() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetMailList), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetMailList))

    End Function

    ''' <summary>
    ''' AT+CNTLIST switches on list mode, so the reply is read in several passes until the line goes
    ''' quiet, and on GSM each wait is five times the configured one.
    ''' </summary>
    Public Function GetMetersList() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetMetersList), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetMetersList))

    End Function

    Public Function GetPIN() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetPIN), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetPIN))

    End Function

    Public Function GetRangeTimeGSM() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetRangeTimeGSM), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetRangeTimeGSM))

    End Function

    Public Function GetRangeTimeMeter() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetRangeTimeMeter), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetRangeTimeMeter))

    End Function

    Public Function GetRoamingRegistration() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetRoamingRegistration), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetRoamingRegistration))

    End Function

    Public Function GetServerMailConfiguration() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetServerMailConfiguration), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetServerMailConfiguration))

    End Function

    Public Function GetServerMailConnectionAuthentication() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetServerMailConnectionAuthentication), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetServerMailConnectionAuthentication))

    End Function

    Public Function GetSMSList() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetSMSList), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetSMSList))

    End Function

    Public Function GetSMSNumber(ByVal Index As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetSMSNumber).Replace("@Index", Index), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetSMSNumber).Replace("@Index", Index))

    End Function

    Public Function GetTelephoneNumber(ByVal Index As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetTelephoneNumber).Replace("@Index", Index), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetTelephoneNumber).Replace("@Index", Index))

    End Function

    Public Function GetTelephonesList() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetTelephonesList), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetTelephonesList))

    End Function

    Public Function GetID() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetID), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetID))

    End Function

    Public Function GetSimNumber() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.GetSimNumber), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.GetSimNumber))

    End Function

    ''' <summary>
    ''' Sends the bare AT, and CleanResponse's OK test serves as the presence check.
    ''' </summary>
    Public Function ModulePresence() As String

        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.ModulePresence), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.ModulePresence))

    End Function

    Public Function ResetModule() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.ResetModule), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.ResetModule))

    End Function

    Public Function ResetRangeTimeGSM() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.ResetRangeTimeGSM), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.ResetRangeTimeGSM))

    End Function

    Public Function ResetRangeTimeMeter() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.ResetRangeTimeMeter), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.ResetRangeTimeMeter))

    End Function

    ''' <summary>
    ''' Numbers are written without zero padding, so 9:05 becomes 9:5. Substring(2, 2) of a
    ''' four-digit year keeps its last two digits.
    ''' </summary>
    Public Function SetClock(ByVal ClockDate As DateTime) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetClock).Replace("@Hour", ClockDate.Hour.ToString)
        CmdAt = CmdAt.Replace("@Minutes", ClockDate.Minute.ToString)
        CmdAt = CmdAt.Replace("@Seconds", ClockDate.Second.ToString)
        CmdAt = CmdAt.Replace("@Year", ClockDate.Year.ToString.Substring(2, 2))
        CmdAt = CmdAt.Replace("@Month", ClockDate.Month.ToString)
        CmdAt = CmdAt.Replace("@Day", ClockDate.Day.ToString)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetFormFactory() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetFormFactory), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetFormFactory))

    End Function

    ''' <summary>
    ''' HexDays is sent as given; no hexadecimal check is made here.
    ''' </summary>
    Public Function SetFrequencyGSM(ByVal HexDays As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetFrequencyGSM).Replace("@HexDays", HexDays), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetFrequencyGSM).Replace("@HexDays", HexDays))

    End Function

    Public Function SetFrequencyMeter(ByVal HexDays As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetFrequencyMeter).Replace("@HexDays", HexDays), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetFrequencyMeter).Replace("@HexDays", HexDays))

    End Function

    ''' <summary>
    ''' Only the hour and minute of TimeStart are used, and HexDays is passed through as given.
    ''' </summary>
    Public Function SetFrequencyReport(ByVal TimeStart As DateTime, ByVal HexDays As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetFrequencyReport).Replace("@Hour", TimeStart.Hour.ToString)
        CmdAt = CmdAt.Replace("@Minutes", TimeStart.Minute.ToString)
        CmdAt = CmdAt.Replace("@HexDays", HexDays)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetGprsConfiguration(ByVal Apn As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetGprsConfiguration).Replace("@Apn", Apn), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetGprsConfiguration).Replace("@Apn", Apn))

    End Function

    ''' <summary>
    ''' Both values go in as given, with no quoting, separated by the comma in the template.
    ''' </summary>
    Public Function SetGprsConnectionAuthentication(ByVal Username As String, ByVal Password As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetGprsConnectionAuthentication).Replace("@Username", Username)
        CmdAt = CmdAt.Replace("@Password", Password)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetMail(ByVal Index As String, ByVal Mail As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetMail).Replace("@Index", Index)
        CmdAt = CmdAt.Replace("@Mail", Mail)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetPIN(ByVal Pin As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetPIN).Replace("@Pin", Pin), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetPIN).Replace("@Pin", Pin))

    End Function

    ''' <summary>
    ''' Only the hour and minute of each DateTime are used, written without zero padding; the date
    ''' parts are ignored.
    ''' </summary>
    Public Function SetRangeTimeGSM(ByVal TimeStart As DateTime, ByVal TimeEnd As DateTime) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetRangeTimeGSM).Replace("@HourStart", TimeStart.Hour.ToString)
        CmdAt = CmdAt.Replace("@MinutesStart", TimeStart.Minute.ToString)
        CmdAt = CmdAt.Replace("@HourEnd", TimeEnd.Hour.ToString)
        CmdAt = CmdAt.Replace("@MinutesEnd", TimeEnd.Minute.ToString)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetRangeTimeMeter(ByVal TimeStart As DateTime, ByVal TimeEnd As DateTime) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetRangeTimeMeter).Replace("@HourStart", TimeStart.Hour.ToString)
        CmdAt = CmdAt.Replace("@MinutesStart", TimeStart.Minute.ToString)
        CmdAt = CmdAt.Replace("@HourEnd", TimeEnd.Hour.ToString)
        CmdAt = CmdAt.Replace("@MinutesEnd", TimeEnd.Minute.ToString)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    ''' <summary>
    ''' Flag is written as its decimal text.
    ''' </summary>
    Public Function SetRoamingRegistration(ByVal Flag As Integer, ByVal OperatorName As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetRoamingRegistration).Replace("@Flag", Flag.ToString)
        CmdAt = CmdAt.Replace("@OperatorName", OperatorName)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetServerMailConfiguration(ByVal MailAdress As String, ByVal ServerSmtp As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetServerMailConfiguration).Replace("@MailAdress", MailAdress)
        CmdAt = CmdAt.Replace("@ServerSmtp", ServerSmtp)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetServerMailConnectionAuthentication(ByVal Username As String, ByVal Password As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetServerMailConnectionAuthentication).Replace("@Username", Username)
        CmdAt = CmdAt.Replace("@Password", Password)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetSmsNumber(ByVal Index As String, ByVal TelephoneNumber As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetSMSNumber).Replace("@Index", Index)
        CmdAt = CmdAt.Replace("@TelephoneNumber", TelephoneNumber)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetGsmNumber(ByVal Index As String, ByVal TelephoneNumber As String) As String
        Dim CmdAt As String

        CmdAt = arCommandAt(ModemType.TlogM, CommandType.SetGsmNumber).Replace("@Index", Index)
        CmdAt = CmdAt.Replace("@TelephoneNumber", TelephoneNumber)

        Return CleanResponse(ResponseAtCommand(CmdAt, ControlChars.Cr), CmdAt)

    End Function

    Public Function SetID(ByVal ID As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetID).Replace("@ID", ID), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetID).Replace("@ID", ID))

    End Function

    Public Function SetSimNumber(ByVal SimNumber As String) As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetSimNumber).Replace("@SimNumber", SimNumber), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetSimNumber).Replace("@SimNumber", SimNumber))

    End Function

    Public Function SetSmsTest() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetSmsTest), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetSmsTest))

    End Function

    Public Function SetMailTest() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetMailTest), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetMailTest))

    End Function

    Public Function SetRFTest() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetRFTest), ControlChars.Cr), arCommandAt(ModemType.TlogM, CommandType.SetRFTest))

    End Function

    ''' <summary>
    ''' The escape byte goes with an empty terminator; on an SMS connection it becomes the whole
    ''' text of a message.
    ''' </summary>
    Public Function SetEscape() As String
        Return CleanResponse(ResponseAtCommand(arCommandAt(ModemType.TlogM, CommandType.SetEscape), ""), arCommandAt(ModemType.TlogM, CommandType.SetEscape))

    End Function

    ''' <summary>
    ''' Strips every copy of the sent command and of TLog-M from the reply, then judges it by
    ''' connection type; ResponseOk and ErrorType are updated on every call. Example on RS232:
    ''' "AT+ID=?", CR LF, X, CR LF, OK loses the echo, contains OK, and with OK removed and trimmed
    ''' gives X with ResponseOk True.
    ''' </summary>
    Private Function CleanResponse(ByVal Response As String, ByVal CommandAT As String)

        Response = Response.Replace(CommandAT, "").Trim
        Response = Response.Replace("TLog-M", "").Trim

        Select Case vConnectionType
            Case ConnectionType.RS232, ConnectionType.GSM
                ' Contains is case-sensitive, so a lower-case ok does not pass, and the Replace
                ' below removes every OK in the text, not only the last one.
                vResponseOk = Response.Contains("OK")
                vErrorType = ErrorTypeFunction(CommandAT, vResponseOk)
                Return Response.Replace("OK", "").Trim

            Case ConnectionType.SMS
                vResponseOk = Response.Contains("ACK")
                vErrorType = ErrorTypeFunction(CommandAT, vResponseOk)
                ' An SMS reply keeps any OK and other text it carries.
                Return Response
            Case Else
                Return "Connnection Type not valid"
        End Select

    End Function


    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' On failure this returns the command name without "AT+" and without arguments:
    ''' "AT+GSMLIST=2,?" gives "GSMLIST" and "AT+VER" gives "VER". On success it returns empty.
    ''' </summary>
    Private Function ErrorTypeFunction(ByVal CommandAT As String, ByVal Ok As Boolean) As String

        If Not Ok Then
            If CommandAT.IndexOf("=") > -1 Then
                CommandAT = CommandAT.Remove(CommandAT.IndexOf("="))
            End If
            Return CommandAT.Replace("AT+", "")
        Else

            Return ""
        End If

    End Function

    ''' <summary>
    ''' Builds fresh settings on every call and leaves the test to CntConnectionRs232; each write,
    ''' purge and buffer read in this class first passes this test.
    ''' </summary>
    Private Function TestConnRs232() As Boolean
        Return PortSettings().TestConnRs232()
    End Function

    ''' <summary>
    ''' Creates new TlogmParameters and settings on every call. RS232 takes the Tlogm values and GSM
    ''' and SMS the Modem values, and the port name is COM followed by the stored port, so 3 gives
    ''' COM3. Unknown stop-bit or parity codes fall back to one stop bit and no parity, and the read
    ''' and write timeouts are both the configured timeout.
    ''' </summary>
    Private Function PortSettings() As CntConnectionRs232
        Dim CntParam As New TlogmParameters
        Dim CntConnRs232 As New CntConnectionRs232

        ' Set parameters connRs232
        Select Case vConnectionType
            Case ConnectionType.RS232
                With CntConnRs232
                    .PortName = "COM" & CntParam.TlogmPort
                    .BaudRate = Convert.ToInt32(CntParam.TlogmBaudRate)
                    .DataBits = Convert.ToInt32(CntParam.TlogmDataBit)

                    Select Case CntParam.TlogmStopBit
                        Case TlogmParameters.DataStopBit.StopBit_1
                            .StopBits = System.IO.Ports.StopBits.One
                        Case TlogmParameters.DataStopBit.StopBit_2
                            .StopBits = System.IO.Ports.StopBits.Two
                        Case Else
                            .StopBits = System.IO.Ports.StopBits.One
                    End Select

                    Select Case CntParam.TlogmParity
                        Case TlogmParameters.DataParity.Parity_Even
                            .Parity = System.IO.Ports.Parity.Even
                        Case TlogmParameters.DataParity.Parity_Mark
                            .Parity = System.IO.Ports.Parity.Mark
                        Case TlogmParameters.DataParity.Parity_None
                            .Parity = System.IO.Ports.Parity.None
                        Case TlogmParameters.DataParity.Parity_Odd
                            .Parity = System.IO.Ports.Parity.Odd
                        Case Else
                            .Parity = System.IO.Ports.Parity.None
                    End Select

                    .ReadTimeout = Convert.ToInt32(CntParam.TlogmTimeout)
                    .WriteTimeout = Convert.ToInt32(CntParam.TlogmTimeout)
                End With

            Case ConnectionType.GSM, ConnectionType.SMS

                With CntConnRs232
                    .PortName = "COM" & CntParam.ModemPort
                    .BaudRate = Convert.ToInt32(CntParam.ModemBaudRate)
                    .DataBits = Convert.ToInt32(CntParam.ModemDataBit)

                    Select Case CntParam.ModemStopBit
                        Case TlogmParameters.DataStopBit.StopBit_1
                            .StopBits = System.IO.Ports.StopBits.One
                        Case TlogmParameters.DataStopBit.StopBit_2
                            .StopBits = System.IO.Ports.StopBits.Two
                        Case Else
                            .StopBits = System.IO.Ports.StopBits.One
                    End Select

                    Select Case CntParam.ModemParity
                        Case TlogmParameters.DataParity.Parity_Even
                            .Parity = System.IO.Ports.Parity.Even
                        Case TlogmParameters.DataParity.Parity_Mark
                            .Parity = System.IO.Ports.Parity.Mark
                        Case TlogmParameters.DataParity.Parity_None
                            .Parity = System.IO.Ports.Parity.None
                        Case TlogmParameters.DataParity.Parity_Odd
                            .Parity = System.IO.Ports.Parity.Odd
                        Case Else
                            .Parity = System.IO.Ports.Parity.None
                    End Select

                    .ReadTimeout = Convert.ToInt32(CntParam.ModemTimeout)
                    .WriteTimeout = Convert.ToInt32(CntParam.ModemTimeout)
                End With

        End Select

        Return CntConnRs232

    End Function

    Public Enum BaudRate
        baud_300 = 300
        baud_1200 = 1200
        baud_2400 = 2400
        baud_4800 = 4800
        baud_9600 = 9600
        baud_19200 = 19200
        baud_38400 = 38400
        baud_57600 = 57600
        baud_115200 = 115200
        baud_230400 = 230400
        baud_460800 = 460800
        baud_921600 = 921600
    End Enum

    Private Delegate Sub CommEventUpdate(ByVal source As Rs232, ByVal mask As Rs232.EventMasks)

    ''' <summary>
    ''' The order of the members fixes their values, and those values are the second index of
    ''' arCommandAt. DeleteRangeTimeMeter, after SetEscape, is 80, the upper bound of arCommandAt;
    ''' a further member needs a larger one.
    ''' </summary>
    Public Enum CommandType
        ' Comandi globali
        ModulePresence
        GetFirmwareVersion
        GetClock
        SetClock
        ResetModule
        GetPIN
        SetPIN
        GetRoamingRegistration
        SetRoamingRegistration
        GetFrequencyMeter
        SetFrequencyMeter
        GetRangeTimeMeter
        SetRangeTimeMeter
        ResetRangeTimeMeter
        GetFrequencyGSM
        SetFrequencyGSM
        GetRangeTimeGSM
        SetRangeTimeGSM
        ResetRangeTimeGSM
        GetFrequencyReport
        SetFrequencyReport
        SetFormFactory
        GetTelephonesList
        GetTelephoneNumber
        AddTelephoneNumber
        DeleteTelephoneNumber
        GetSMSList
        GetSMSNumber
        AddSMSNumber
        DeleteSMSNumber
        GetMailList
        GetMail
        AddMail
        DeleteMail
        GetMetersList
        AddMeter
        DeleteMeter
        GetGprsConfiguration
        SetGprsConfiguration
        DeleteGprsConfiguration
        GetGprsConnectionAuthentication
        SetGprsConnectionAuthentication
        GetServerMailConfiguration
        SetServerMailConfiguration
        GetServerMailConnectionAuthentication
        SetServerMailConnectionAuthentication
        DeleteGprsConnectionAuthentication
        DeleteRangeTimeGSM
        ''' <summary>
        ''' 48 is also the value this member would get by position, so the numbering stays
        ''' continuous.
        ''' </summary>
        DeleteServerMailConfiguration = 48
        DeleteServerMailConnectionAuthentication
        SetGsmNumber
        SetSMSNumber
        SetMail
        GetID
        SetID
        GetSimNumber
        SetSimNumber
        SetSmsTest
        SetMailTest
        SetRFTest


        'Comandi GSM
        SimStatus
        ''' <summary>
        ''' SimRegistrataAllaRete is 61, right after SimStatus at 60, the first modem command; the
        ''' 60 logger commands before them take 0 to 59.
        ''' </summary>
        SimRegistrataAllaRete
        IdGsmOperator
        SignalQuality
        GetCurrentMessageFormat
        SetCurrentMessageFormat
        SaveConfiguration
        DestinationMessage
        SendMessage
        ReadMessage
        ReadAllMessages
        DeleteMessage
        ReceiptMessageEnabled
        ConnectionTypeModemMultistandardV32
        ConnectionTypeModemV32
        ConnectionTypeModemV110
        ModemDialing
        DisconnectModem
        AutomaticConnection
        SetEscape
        DeleteRangeTimeMeter


    End Enum

    Public Enum ConnectionType As Short
        RS232 = 0
        GSM = 1
        SMS = 2
    End Enum

    Public Enum ModemStatus
        NotReady
        Ready
    End Enum

    ''' <summary>
    ''' These values are the first index of arCommandAt, and row 0 holds the logger commands.
    ''' OpenComm converts the stored modem setting into this type.
    ''' </summary>
    Public Enum ModemType As Short
        TlogM = 0
        DigicomPocketMicro
        Wavecom
        DigicomUsbWaveGprsM
    End Enum

    Public Enum StatusLine As Short
        ClearToSendOn
        DataSetReadyOn
        RingIndicatorOn
        CarrierDetect
    End Enum

    Public Enum TlogmStatus
        NotReady
        Ready
    End Enum

End Class
