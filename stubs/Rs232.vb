' Stand-in for the outside Rs232 serial-port class that TlogmIO uses: it cannot be had here, so this
' small replacement does the same work on System.IO.Ports.SerialPort, with only the members TlogmIO calls.
Imports System.IO.Ports

Public Class Rs232

    Private mPort As New SerialPort
    Private mRing As Boolean

    <Flags>
    Public Enum PurgeBuffers
        RXClear = 1
        TxClear = 2
    End Enum

    Public Enum ModemStatusBits
        ClearToSendOn
        DataSetReadyOn
        RingIndicatorOn
        CarrierDetect
    End Enum

    Public Enum EventMasks
        RxChar
    End Enum

    ''' <summary>
    ''' The number of the COM port: 3 opens "COM3".
    ''' </summary>
    Public Property Port As Integer
    Public Property BaudRate As Integer
    Public Property DataBit As Integer
    Public Property StopBit As StopBits
    Public Property Parity As Parity
    ''' <summary>
    ''' Read and write timeout in milliseconds.
    ''' </summary>
    Public Property Timeout As Integer

    ''' <summary>
    ''' The text of the last Read.
    ''' </summary>
    Public ReadOnly Property InputStreamString As String = ""

    Public Sub Open()
        mPort = New SerialPort("COM" & Port, BaudRate, Parity, DataBit, StopBit)
        mPort.ReadTimeout = Timeout
        mPort.WriteTimeout = Timeout
        AddHandler mPort.PinChanged, Sub(sender, e) mRing = mRing Or e.EventType = SerialPinChange.Ring
        mPort.Open()
    End Sub

    Public Sub Close()
        mPort.Close()
    End Sub

    Public Sub Write(ByVal Text As String)
        mPort.Write(Text)
    End Sub

    Public Sub Read(ByVal Count As Integer)
        Dim Buffer(Count - 1) As Byte
        _InputStreamString = mPort.Encoding.GetString(Buffer, 0, mPort.Read(Buffer, 0, Count))
    End Sub

    Public ReadOnly Property InBufferCount As Integer
        Get
            Return mPort.BytesToRead
        End Get
    End Property

    Public Sub PurgeBuffer(ByVal Buffers As PurgeBuffers)
        If Buffers.HasFlag(PurgeBuffers.RXClear) Then mPort.DiscardInBuffer()
        If Buffers.HasFlag(PurgeBuffers.TxClear) Then mPort.DiscardOutBuffer()
    End Sub

    Public Function CheckLineStatus(ByVal Bit As ModemStatusBits) As Boolean
        Select Case Bit
            Case ModemStatusBits.DataSetReadyOn
                Return mPort.DsrHolding
            Case ModemStatusBits.CarrierDetect
                Return mPort.CDHolding
            Case ModemStatusBits.RingIndicatorOn
                ' SerialPort reports the ring only as an event: true once a ring came since the last check.
                CheckLineStatus = mRing
                mRing = False
            Case Else
                Return mPort.CtsHolding
        End Select
    End Function

End Class
