Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports EldeRia

''' <summary>
''' Tests that WebClientWithTimeout downloads from a local HttpListener, and that it gives up with a
''' Timeout WebException on a TCP listener that accepts connections but never replies. Each test
''' binds to loopback only and closes its listener in Finally, so a failed assertion still frees the
''' port.
''' </summary>
Public Class WebClientWithTimeoutTests

    <Fact>
    Public Sub DownloadsFromALocalServer()
        Dim port As Integer = FreePort()
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Try
            ' The server thread answers one request and echoes the request path, so the expected
            ' text shows the path reached the server intact.
            Dim server As Task = Task.Run(Sub()
                                              Dim context As HttpListenerContext = listener.GetContext()
                                              Dim body As Byte() = Encoding.UTF8.GetBytes("content of " & context.Request.Url.AbsolutePath)
                                              context.Response.OutputStream.Write(body, 0, body.Length)
                                              context.Response.Close()
                                          End Sub)
            Using client As New WebClientWithTimeout()
                Assert.Equal("content of /file.txt", client.DownloadString("http://127.0.0.1:" & port & "/file.txt"))
            End Using
            ' This confirms the server task ended within five seconds; if it faulted, Wait
            ' rethrows its exception inside an AggregateException.
            Assert.True(server.Wait(5000))
        Finally
            listener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub GivesUpOnAServerThatDoesNotAnswerWithinFiveSeconds()
        ' Accepts connections (through the backlog) but never answers.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim url As String = "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/"
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Dim ex As WebException = Assert.Throws(Of WebException)(Function() New WebClientWithTimeout().DownloadString(url))
            Assert.Equal(WebExceptionStatus.Timeout, ex.Status)
            ' The 4.5-second floor shows the client waited close to its five seconds instead of
            ' failing at once; the 30-second ceiling allows for slow machines.
            Assert.InRange(watch.Elapsed.TotalSeconds, 4.5, 30)
        Finally
            silent.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Port 0 lets the OS pick an unused loopback port, and stopping the probe releases it for the
    ''' caller.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function
End Class
