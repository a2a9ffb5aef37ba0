''' <summary>
''' One SMS read from the modem: who sent it, its text and when it was stored.
''' </summary>
Public Class SMSDeliver
    Public Originator As String
    Public Body As String
    Public TimeStamp As DateTime
End Class
