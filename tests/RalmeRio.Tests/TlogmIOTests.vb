Imports RalmeRio.TlogmIO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Parallel runs are disabled because each Device rewrites a process-wide environment variable and
''' shared settings files; each test also uses its own port number, 21 to 29.
''' </summary>
Public Class TlogmIOTests

    <Fact>
    Public Sub Rs232_LoggerCommands()
        Using New Device(21)
            Dim Io As New TlogmIO(ConnectionType.RS232)
            Io.OpenComm()
            Assert.Equal(TlogmStatus.Ready, Io.Status)
            Assert.Equal("2.1", Io.GetFirmwareVersion())
            Assert.True(Io.ResponseOk)
            Assert.Equal("TLOGM0001", Io.GetID())
            Assert.Equal("", Io.ModulePresence())
            Assert.True(Io.ResponseOk)

            Dim Clock As New DateTime(2026, 3, 4, 5, 6, 7)
            Io.SetClock(Clock)
            ' The clock comes back as the current culture's ToString of the same date and time, so
            ' seconds are kept.
            Assert.Equal(Clock.ToString(), Io.GetClock())

            Io.AddTelephoneNumber(2, "+39333444555")
            ' A list entry is written as the index, a comma, then the number.
            Assert.Contains("2,+39333444555", Io.GetTelephonesList())
            Io.CloseComm()
            Assert.Equal(TlogmStatus.NotReady, Io.Status)
        End Using
    End Sub

    <Fact>
    Public Sub Rs232_DeleteAndResetRangeTimeMeterKeepTheMailServer()
        Using New Device(22)
            Dim Io As New TlogmIO(ConnectionType.RS232)
            Io.OpenComm()
            Io.SetServerMailConfiguration("log@example.org", "smtp.example.org")
            Io.SetRangeTimeMeter(New DateTime(2026, 1, 1, 8, 0, 0), New DateTime(2026, 1, 1, 17, 30, 0))
            ' Only hours and minutes come back, without zero padding: 08:00 reads as "8:0", 17:30
            ' as "17:30".
            Assert.Equal("8:0,17:30", Io.GetRangeTimeMeter())
            Io.DeleteRangeTimeMeter()
            Assert.True(Io.ResponseOk)
            Assert.Equal("", Io.GetRangeTimeMeter())
            ' Read after the delete to show that deleting the range leaves the mail server
            ' settings in place.
            Assert.Equal("log@example.org,smtp.example.org", Io.GetServerMailConfiguration())
            ' A second range is set so that ResetRangeTimeMeter is shown to empty it as well.
            Io.SetRangeTimeMeter(New DateTime(2026, 1, 1, 4, 10, 0), New DateTime(2026, 1, 1, 5, 20, 0))
            Io.ResetRangeTimeMeter()
            Assert.True(Io.ResponseOk)
            Assert.Equal("", Io.GetRangeTimeMeter())
            Io.CloseComm()
        End Using
    End Sub

    <Fact>
    Public Sub Rs232_RefusedCommandAndClosedPort()
        Using New Device(23)
            Dim Io As New TlogmIO(ConnectionType.RS232)
            ' Before OpenComm, asking for carrier detect gives False rather than throwing.
            Assert.False(Io.CheckStatusLine(StatusLine.CarrierDetect))
            Io.OpenComm()
            Assert.Contains("ERROR", Io.GetTelephoneNumber("9"))
            Assert.False(Io.ResponseOk)
            Assert.Equal("GSMLIST", Io.ErrorType)
            Io.CloseComm()
            ' Once closed, commands return this error text instead of throwing, and ResponseOk
            ' turns false.
            Assert.Equal("Error on Write to RS232", Io.GetFirmwareVersion())
            Assert.False(Io.ResponseOk)
            Assert.Equal("", Io.ReadBuffer(100))
        End Using
    End Sub

    <Fact>
    Public Sub Open_PortMissing_ReportsTheError()
        Using New Device(24)
            ' Deleting the file named COM24 in the working folder takes away the port the script
            ' made, so OpenComm fails with code 1.
            File.Delete("COM24")
            Dim Io As New TlogmIO(ConnectionType.RS232)
            Io.OpenComm()
            Assert.Equal(TlogmStatus.NotReady, Io.Status)
            Assert.Equal(1, Io.OpenConnErrorCode)
            Assert.NotEqual("", Io.ErrorMessage)
        End Using
    End Sub

    <Fact>
    Public Sub Gsm_RegistersCallsAndHangsUp()
        Using New Device(25, "--modem", "--delay", "1500")
            Dim Io As New TlogmIO(ConnectionType.GSM)
            Io.OpenComm()
            Assert.Equal(TlogmStatus.Ready, Io.Status)
            Assert.Equal("OK", Io.SimStatus)
            ' The operator code is compared with its surrounding quotes included.
            Assert.Equal("""I TIM""", Io.GsmOperatorCode)
            Assert.Equal("Ottimo", Io.QualityOfSignal)

            Assert.Contains("CONNECT", Io.ConnettiModemRemoto("0612345678"))
            Assert.Equal("2.1", Io.GetFirmwareVersion())
            Assert.True(Io.ResponseOk)
            Assert.Contains("OK", Io.SconnettiModemRemoto())
            ' After the hang-up the logger no longer answers, so the same command returns ERROR.
            Assert.Contains("ERROR", Io.GetFirmwareVersion())
            Io.CloseComm()
        End Using
    End Sub

    <Fact>
    Public Sub Gsm_CallConnectedWithinTheDialRead_ReturnsTheConnect()
        ' Same flow as the test above, with a delay of 100 instead of 1500; CONNECT must still be
        ' returned when it comes back during the dial's own read.
        Using New Device(29, "--modem", "--delay", "100")
            Dim Io As New TlogmIO(ConnectionType.GSM)
            Io.OpenComm()
            Assert.Contains("CONNECT", Io.ConnettiModemRemoto("0612345678"))
            Io.CloseComm()
        End Using
    End Sub

    <Fact>
    Public Sub Gsm_SimWaitingForPin_ClosesWithThePinError()
        ' With --pin the script's SIM waits for a PIN, so OpenComm stays NotReady with code 2.
        Using New Device(26, "--modem", "--pin")
            Dim Io As New TlogmIO(ConnectionType.GSM)
            Io.OpenComm()
            Assert.Equal(TlogmStatus.NotReady, Io.Status)
            Assert.Equal("ERRORE: richiesto codice PIN", Io.ErrorMessage)
            Assert.Equal(2, Io.OpenConnErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub Sms_LoggerCommandComesBackByReplySms()
        Using New Device(27, "--modem", "--delay", "1500")
            Dim Io As New TlogmIO(ConnectionType.SMS)
            Io.TelephoneNumber = "+39333000111"
            Io.OpenComm()
            Assert.Equal(TlogmStatus.Ready, Io.Status)
            Dim Reply As String = Io.GetFirmwareVersion()
            ' The reply is passed as the message, so a failure shows what came back.
            Assert.True(Io.ResponseOk, Reply)
            Assert.Equal("2.1" & vbCrLf & "ACK", Reply)
            Io.CloseComm()
        End Using
    End Sub

    <Fact>
    Public Sub Sms_ReadListAndDeleteStoredMessages()
        ' Each --sms argument stores one message as number:text, in order, so "first ACK" is
        ' message 1.
        Using New Device(28, "--modem", "--sms", "+39111:first ACK", "--sms", "+39222:second ACK")
            Dim Io As New TlogmIO(ConnectionType.SMS)
            Io.OpenComm()
            Assert.Contains("first ACK", Io.ReadMessage("1"))
            Dim All As String = Io.ReadAllMessage()
            Assert.Contains("+39111", All)
            Assert.Contains("second ACK", All)
            Io.DeleteSMSMessage("1")
            ' After message 1 is deleted, the listing no longer contains its text.
            Assert.DoesNotContain("first", Io.ReadAllMessage())
            Io.CloseComm()
        End Using
    End Sub

End Class
