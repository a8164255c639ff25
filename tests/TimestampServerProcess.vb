''' <summary>
''' The local time-stamp server stand-in (stubs/TimestampServer) started as a process on a free port
''' of 127.0.0.1 with the TimeStamping test certificate; Dispose stops it.
''' </summary>
Public Class TimestampServerProcess
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly _server As Process

    Public Sub New()
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        Dim testFolder As String = Path.GetDirectoryName(GetType(TimestampServerProcess).Assembly.Location)
        Dim program As String = Path.Combine(testFolder, "..", "..", "..", "..", "stubs", "TimestampServer", "bin",
                                             Path.GetFileName(Path.GetDirectoryName(testFolder)), "net48", "TimestampServer.exe")
        _server = Process.Start(New ProcessStartInfo("mono", """" & program & """ " & port & " """ & TestCertificate.TimeStamping.PfxPath & """ " & TestCertificate.Password) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' The server writes its first line once it listens.
        _server.StandardOutput.ReadLine()
        Url = "http://127.0.0.1:" & port & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _server.HasExited Then _server.Kill()
        _server.WaitForExit()
        _server.Dispose()
    End Sub
End Class
