''' <summary>
''' Starts the device stand-in (stubs/tlogm_device.py) as port COM&lt;n&gt; in the working folder, and
''' writes the settings TlogmIO reads into a temporary config folder with short timeouts.
''' </summary>
Public Class Device
    Implements IDisposable

    ''' <summary>
    ''' The running script; Dispose kills it and then waits for it to exit, so the port it serves is
    ''' released before the next test starts its own script.
    ''' </summary>
    Private ReadOnly Stub As Process

    Public Sub New(Port As Integer, ParamArray Args() As String)
        WriteSettings(Port)
        Dim Dir As String = AppContext.BaseDirectory
        ' Walks up one folder at a time from the test output folder until the script is found; the
        ' trailing slash is trimmed first because GetDirectoryName("/repo/bin/") gives
        ' "/repo/bin", not "/repo".
        Do Until File.Exists(Path.Combine(Dir, "stubs", "tlogm_device.py"))
            Dir = Path.GetDirectoryName(Dir.TrimEnd("/"c))
        Loop
        ' Standard output is redirected so the constructor can wait for the script's first line.
        Dim Info As New ProcessStartInfo("python3") With {.RedirectStandardOutput = True}
        Info.ArgumentList.Add(Path.Combine(Dir, "stubs", "tlogm_device.py"))
        Info.ArgumentList.Add("COM" & Port)
        For Each Arg As String In Args
            Info.ArgumentList.Add(Arg)
        Next
        Stub = Process.Start(Info)
        ' Blocks until the script prints its first line; any other text fails the test before
        ' TlogmIO touches the port.
        Assert.Equal("ready", Stub.StandardOutput.ReadLine())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Stub.Kill()
        Stub.WaitForExit()
    End Sub

    Private Shared Sub WriteSettings(Port As Integer)
        ' On Linux, .NET resolves ApplicationData from XDG_CONFIG_HOME, so the settings below land
        ' in the temporary folder rather than the user's own config.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "RalmeRio.Tests")).FullName)
        Dim Config As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ECVCON_Configurator"
        Dim LanguageID As Integer = New Parameters().LanguageID ' creates Parameters.xml
        Dim Param As New DataTable
        Param.ReadXml(Config & "\Parameters.xml")
        ' Only the first row of Parameters.xml is changed; its other columns keep what Parameters
        ' wrote.
        Param.Rows(0)("TimeoutSMS") = "500"
        Param.Rows(0)("TimeoutGSM") = "500"
        Param.WriteXml(Config & "\Parameters.xml", XmlWriteMode.WriteSchema)

        Dim Lines As New DataTable("ECVCON_Parameters")
        For Each Column As String In {"ModemType", "Port", "BaudRate", "DataBit", "StopBit", "Parity", "TimeOut"}
            Lines.Columns.Add(Column)
        Next
        ' Both rows name the same COM port, so either row reaches the one script started for this
        ' test.
        Lines.Rows.Add("TlogM", "COM" & Port, "9600", "8", "1", "None", "1000")
        Lines.Rows.Add("Wavecom", "COM" & Port, "9600", "8", "1", "None", "1000")
        Lines.WriteXml(Config & "\ECVCON_Parameters.xml", XmlWriteMode.WriteSchema)
    End Sub

End Class
