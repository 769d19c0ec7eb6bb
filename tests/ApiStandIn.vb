''' <summary>The web API's stand-in, started on a free loopback port for one test and stopped after it.</summary>
Public Class ApiStandIn
    Implements IDisposable
    ''' <summary>
    ''' Base address with no trailing slash. ProgramFolder adds "/status" to it for the internet
    ''' check and writes it into Exceptions.ini as the API root.
    ''' </summary>
    Public ReadOnly Url As String
    ''' <summary>
    ''' A new temp folder for each instance. ManifestApi creates it at startup and writes each
    ''' submitted manifest there, so Files lists only this test's uploads.
    ''' </summary>
    Public ReadOnly Received As String = Path.Combine(Path.GetTempPath(), "api-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Server As Process

    ' Shippers as the stand-in takes them: "100001" or "100001=yyyy-MM-dd,yyyy-MM-dd".
    Public Sub New(ParamArray Shippers As String())
        Dim Port = FreePort()
        Url = "http://127.0.0.1:" & Port
        ' The server gets the fixed key KEY, which is ProgramFolder's default key. A folder built
        ' with any other key gets 401 on every call except /status.
        Server = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ManifestApi.exe")}"" {Port} KEY ""{Received}"" {String.Join(" ", Shippers)}") With
            {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its "Listening on" line. The server prints it only after
        ' Listener.Start, so the program's requests find the port open.
        Server.StandardOutput.ReadLine()
    End Sub

    ''' <summary>
    ''' Binds port 0 so the system picks an unused loopback port, reads that number back, and
    ''' releases the port for the caller to use.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        FreePort = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
    End Function

    ''' <summary>
    ''' Returns bare file names in sorted order, so tests can compare them with FileName columns
    ''' sorted the same way.
    ''' </summary>
    Public Function Files() As String()
        Return Directory.GetFiles(Received).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    ''' <summary>
    ''' Kills the server because its request loop never ends on its own, then removes whatever it
    ''' received.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.Dispose()
        If Directory.Exists(Received) Then Directory.Delete(Received, True)
    End Sub
End Class

''' <summary>A gateway in front of an API that is down: its status page answers, every API call gets an HTML error page.</summary>
Public Class DownGateway
    Implements IDisposable
    ''' <summary>
    ''' The port is chosen when the object is built, before the constructor registers it as the
    ''' listener's prefix.
    ''' </summary>
    Public ReadOnly Url As String = "http://127.0.0.1:" & ApiStandIn.FreePort()
    Private ReadOnly Listener As New Net.HttpListener

    Public Sub New()
        Listener.Prefixes.Add(Url & "/")
        Listener.Start()
        ' Runs on a background thread so that a GetContext still waiting does not keep the test
        ' process alive.
        Call New Threading.Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>
    ''' Runs until Dispose closes the listener. The exception GetContext then throws is swallowed
    ''' only when the listener has stopped listening, and other exceptions are not caught.
    ''' </summary>
    Private Sub Serve()
        Dim Page = Text.Encoding.UTF8.GetBytes("<html><body><h1>502 Bad Gateway</h1></body></html>")
        Try
            Do
                Dim Context = Listener.GetContext()
                ' /status answers 200, so the program's internet check passes and it goes on to
                ' call the API. Every API route then gets 502 with an HTML body that is not JSON.
                Context.Response.StatusCode = If(Context.Request.Url.AbsolutePath = "/status", 200, 502)
                Context.Response.ContentType = "text/html"
                Context.Response.OutputStream.Write(Page, 0, Page.Length)
                Context.Response.Close()
            Loop
        Catch ex As Exception When Not Listener.IsListening
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class
